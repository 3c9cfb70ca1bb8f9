/* Replacement for the propagation prediction engine dvoa.dll, written for this project. It is a plain
 * stand-in and not the real engine. RouteCalculation (001_RoutingLib) loads it as dvoa.dll and calls
 * Predict(json) with the query that CreateDVOACapQuery builds: RxLocations, Hours, Freqs [MHz] and
 * Params with Ssn, Month, RequiredSnr, TxLoc, TxPower and ManMadeNoiseAt3MHz. For every receiver,
 * frequency and hour, Predict answers with one SNR line and then one REL line, in the fixed columns
 * that RouteCalculation.Propagation.cs reads: the value sits in columns 11-15 and the line ends in SNR or REL.
 * The values come from a simple, deterministic sky-wave model:
 *   - the great-circle path from TxLoc to the receiver, cut into hops of at most 4000 km;
 *   - the F2 critical frequency, which rises with the sunspot number and with the sun's elevation
 *     at the path midpoint (month and UTC hour);
 *   - a MUF that grows with hop length;
 *   - loss made of free space along the slant ray, daytime absorption falling with frequency, ground
 *     reflections, and a steep extra loss above the MUF;
 *   - man-made noise falling with frequency.
 * SNR is the median signal-to-noise ratio in dB in 1 Hz. REL is the chance that the SNR reaches
 * RequiredSnr when the SNR varies normally around that median. */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* RouteCalculation.Types.cs binds Predict as a StdCall delegate; that matters only on 32-bit x86. */
#if defined(__i386__)
#define PREDICT_CALL __attribute__((stdcall))
#else
#define PREDICT_CALL
#endif

#define PI 3.14159265358979323846
#define RAD (PI / 180.0)
#define EARTH_KM 6371.0
#define MAX_HOP_KM 4000.0
#define LAYER_KM 300.0
#define SNR_SPREAD_DB 10.0
#define LINE_LEN 64

/* ---- Reading the query: just enough JSON to walk its objects and arrays ---- */

static const char *ws(const char *p)
{
    while (*p == ' ' || *p == '\t' || *p == '\r' || *p == '\n')
        p++;
    return p;
}

/* p is at an opening quote; returns what follows the closing quote. */
static const char *str_end(const char *p)
{
    for (p++; *p && *p != '"'; p++)
        if (*p == '\\' && p[1])
            p++;
    return *p ? p + 1 : p;
}

/* Returns what follows the value at p (a string, an object, an array, a number or a literal). */
static const char *skip(const char *p)
{
    int depth = 0;

    p = ws(p);
    if (*p == '"')
        return str_end(p);
    if (*p == '{' || *p == '[') {
        while (*p) {
            if (*p == '"') {
                p = str_end(p);
                continue;
            }
            if (*p == '{' || *p == '[')
                depth++;
            else if ((*p == '}' || *p == ']') && --depth == 0)
                return p + 1;
            p++;
        }
        return p;
    }
    while (*p && *p != ',' && *p != '}' && *p != ']')
        p++;
    return p;
}

/* The value of member key of the object at p, or NULL. */
static const char *member(const char *p, const char *key)
{
    size_t n = strlen(key);

    if (p == NULL || *(p = ws(p)) != '{')
        return NULL;
    p++;
    while (*(p = ws(p)) == '"') {
        int found = strncmp(p + 1, key, n) == 0 && p[n + 1] == '"';
        p = ws(str_end(p));
        if (*p++ != ':')
            return NULL;
        if (found)
            return ws(p);
        p = ws(skip(p));
        if (*p == ',')
            p++;
    }
    return NULL;
}

/* Element i of the array at p, or NULL. */
static const char *element(const char *p, int i)
{
    if (p == NULL || *(p = ws(p)) != '[')
        return NULL;
    p++;
    for (;;) {
        p = ws(p);
        if (*p == ']' || *p == '\0')
            return NULL;
        if (i-- == 0)
            return p;
        p = ws(skip(p));
        if (*p == ',')
            p++;
    }
}

/* A JSON number (without exponent), read the same way whatever the C locale is. */
static double number(const char *p, double dflt)
{
    double value = 0, scale = 1, sign = 1;
    int digits = 0;

    if (p == NULL)
        return dflt;
    if (*p == '-') {
        sign = -1;
        p++;
    }
    for (; *p >= '0' && *p <= '9'; p++, digits++)
        value = value * 10 + (*p - '0');
    if (*p == '.')
        for (p++; *p >= '0' && *p <= '9'; p++, digits++)
            value += (*p - '0') * (scale /= 10);
    return digits ? sign * value : dflt;
}

/* ---- The model ---- */

struct params {
    double tx_lat, tx_lon;      /* degrees */
    double ssn, month;
    double required_snr;        /* dB in 1 Hz */
    double power_w;
    double noise_3mhz;          /* man-made noise at 3 MHz, -dBW in 1 Hz */
};

static double clamp(double x, double lo, double hi)
{
    return x < lo ? lo : x > hi ? hi : x;
}

/* Median SNR (dB in 1 Hz) at the receiver for one frequency and one UTC hour. */
static double median_snr(const struct params *prm, double rx_lat, double rx_lon, double mhz, int utc_hour)
{
    double lat1 = prm->tx_lat * RAD, lat2 = rx_lat * RAD;
    double dlon = (rx_lon - prm->tx_lon) * RAD;
    double a = pow(sin((lat2 - lat1) / 2), 2) + cos(lat1) * cos(lat2) * pow(sin(dlon / 2), 2);
    double km = 2 * EARTH_KM * atan2(sqrt(a), sqrt(1 - a));

    /* The sun's elevation at the path midpoint (declination of mid-month, hour angle from UTC). */
    double bx = cos(lat2) * cos(dlon), by = cos(lat2) * sin(dlon);
    double mid_lat = atan2(sin(lat1) + sin(lat2), sqrt(pow(cos(lat1) + bx, 2) + by * by));
    double mid_lon = prm->tx_lon + atan2(by, cos(lat1) + bx) / RAD;
    double decl = 23.44 * RAD * sin(2 * PI * (284 + 30.4 * (prm->month - 1) + 15) / 365.0);
    double hour_angle = (utc_hour + mid_lon / 15.0 - 12.0) * 15.0 * RAD;
    double sin_elev = sin(mid_lat) * sin(decl) + cos(mid_lat) * cos(decl) * cos(hour_angle);
    double day = clamp((sin_elev + 0.1) / 0.4, 0, 1);

    /* F2 critical frequency (MHz) and the MUF of the hop: 1x overhead, 3x for a 4000 km hop. */
    double ssn = clamp(prm->ssn, 0, 250);
    double fof2 = 3.0 + 0.015 * ssn + day * (3.0 + 0.025 * ssn);
    int hops = km > MAX_HOP_KM ? (int)ceil(km / MAX_HOP_KM) : 1;
    double hop_km = km / hops;
    double muf = fof2 * (1.0 + 2.0 * hop_km / MAX_HOP_KM);

    /* Loss (dB): free space along the slant ray up to the layer and down again, absorption by day,
     * ground reflections between hops, and the steep loss above the MUF. */
    double ray_km = hops * 2.0 * sqrt(pow(hop_km / 2, 2) + LAYER_KM * LAYER_KM);
    double loss = 32.45 + 20 * log10(mhz) + 20 * log10(ray_km);
    loss += hops * day * 400.0 / pow(mhz + 1.5, 2);
    loss += (hops - 1) * 2.0;
    if (mhz > muf)
        loss += 100.0 * (mhz / muf - 1.0);

    double signal_dbw = 10 * log10(prm->power_w > 0 ? prm->power_w : 1) - loss;
    double noise_dbw = -prm->noise_3mhz - 27.7 * log10(mhz / 3.0);
    return signal_dbw - noise_dbw;
}

/* The chance (0..1) that the SNR reaches the required SNR. */
static double reliability(double snr, double required_snr)
{
    return 0.5 * erfc((required_snr - snr) / (SNR_SPREAD_DB * sqrt(2.0)));
}

/* ---- The export ---- */

static char *output = NULL;

/* Returns ANSI text owned by this library, valid until the next call. */
PREDICT_CALL const char *Predict(const char *json)
{
    const char *args, *prm_obj, *tx, *hours, *freqs, *rx_list, *rx;
    struct params prm;
    int start, step, count, n_rx, n_freq, r, f, k;
    size_t used = 0;

    free(output);
    output = NULL;
    if (json == NULL)
        return "";
    args = member(json, "Arguments");
    prm_obj = member(json, "Params");
    tx = member(prm_obj, "TxLoc");
    hours = member(args, "Hours");
    freqs = member(args, "Freqs");
    rx_list = member(args, "RxLocations");
    if (tx == NULL)
        return "";

    prm.tx_lat = number(member(tx, "Lat"), 0);
    prm.tx_lon = number(member(tx, "Lon"), 0);
    prm.ssn = number(member(prm_obj, "Ssn"), 0);
    prm.month = number(member(prm_obj, "Month"), 6);
    prm.required_snr = number(member(prm_obj, "RequiredSnr"), 0);
    prm.power_w = number(member(prm_obj, "TxPower"), 100);
    prm.noise_3mhz = number(member(prm_obj, "ManMadeNoiseAt3MHz"), 145);
    start = (int)number(member(hours, "Start"), 1);
    step = (int)number(member(hours, "Step"), 1);
    count = (int)clamp(number(member(hours, "Count"), 24), 0, 8760);
    for (n_rx = 0; element(rx_list, n_rx) != NULL; n_rx++)
        ;
    for (n_freq = 0; element(freqs, n_freq) != NULL; n_freq++)
        ;

    output = malloc((size_t)n_rx * n_freq * count * 2 * LINE_LEN + 1);
    if (output == NULL)
        return "";
    output[0] = '\0';
    for (r = 0; r < n_rx; r++) {
        rx = element(rx_list, r);
        double rx_lat = number(member(rx, "Lat"), 0), rx_lon = number(member(rx, "Lon"), 0);
        for (f = 0; f < n_freq; f++) {
            double mhz = clamp(number(element(freqs, f), 0), 0.1, 9999);
            int khz = (int)lround(mhz * 1000);
            for (k = 0; k < count; k++) {
                int hour = (int)clamp(start + k * step, -999, 9999);
                double snr = median_snr(&prm, rx_lat, rx_lon, mhz, ((hour % 24) + 24) % 24);
                int rel = (int)lround(100 * reliability(snr, prm.required_snr));
                used += sprintf(output + used, "%4d%7d%5d SNR\n", hour, khz, (int)lround(clamp(snr, -999, 9999)));
                used += sprintf(output + used, "%4d%7d%2d.%02d REL\n", hour, khz, rel / 100, rel % 100);
            }
        }
    }
    return output;
}
