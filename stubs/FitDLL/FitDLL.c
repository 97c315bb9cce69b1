/* Stand-in for FitDLL.dll (Fit_Convert): decodes a FIT file's weight_scale and user_profile messages into TLFit's ';' lines. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { unsigned char num, size, type; } FieldDef;
typedef struct { int used, big, global, nfields, devsize; FieldDef f[255]; } MsgDef;
/* One output column: line index, FIT field number and scale (0 = the string field). */
typedef struct { int idx, field, scale; } Col;

static const Col scaleCols[] = { {1, 253, 1}, {2, 0, 100}, {3, 1, 100}, {4, 2, 100}, {6, 5, 100}, {8, 7, 4},
    {9, 9, 4}, {10, 8, 1}, {11, 10, 1}, {12, 11, 1}, {13, 4, 100} };
static const Col profileCols[] = { {1, 0, 0}, {3, 1, 1}, {4, 2, 1}, {5, 3, 1} };
/* Element size of each FIT base type (type & 0x1F). */
static const int typeSize[17] = { 1, 1, 1, 2, 2, 4, 4, 1, 4, 8, 1, 2, 4, 1, 8, 8, 8 };

static unsigned crc16(const unsigned char *p, long n)
{
    unsigned crc = 0;
    while (n-- > 0) { crc ^= *p++; for (int i = 0; i < 8; i++) crc = (crc & 1) ? (crc >> 1) ^ 0xA001 : crc >> 1; }
    return crc;
}

/* Reads one field as a number; returns 0 when it holds the type's invalid value. */
static int fieldValue(const unsigned char *p, const FieldDef *fd, int big, double *out)
{
    int t = fd->type & 0x1F, n = t < 17 ? typeSize[t] : 1;
    unsigned long long u = 0, ones;
    if (t == 7 || n > fd->size) return 0;
    for (int i = 0; i < n; i++) u |= (unsigned long long)p[big ? n - 1 - i : i] << (8 * i);
    ones = n == 8 ? ~0ULL : (1ULL << (8 * n)) - 1;
    if (t == 1 || t == 3 || t == 5 || t == 14) {            /* signed: invalid is the largest positive value */
        if (u == ones >> 1) return 0;
        *out = (u >> (8 * n - 1)) ? (double)(long long)(u | ~ones) : (double)u;
    } else if (t == 10 || t == 11 || t == 12 || t == 16) {  /* the z types: invalid is 0 */
        if (u == 0) return 0;
        *out = (double)u;
    } else {
        if (u == ones) return 0;
        if (t == 8) { unsigned v = (unsigned)u; float f; memcpy(&f, &v, 4); *out = f; }
        else if (t == 9) memcpy(out, &u, 8);
        else *out = (double)u;
    }
    return 1;
}

static void writeLine(FILE *out, int code, const Col *cols, int ncols, int last, const double *v, const char *ok, const char *name)
{
    fprintf(out, "%d", code);
    for (int idx = 1; idx <= last; idx++) {
        fputc(';', out);
        for (int c = 0; c < ncols; c++)
            if (cols[c].idx == idx) {
                if (cols[c].scale == 0) fputs(name, out);
                else if (ok[cols[c].field]) fprintf(out, "%.10g", v[cols[c].field] / cols[c].scale);
            }
    }
    fputc('\n', out);
}

/* Returns the number of lines written, 0 on error (then no output file is left). */
unsigned char Fit_Convert(const char *infile, const char *outfile)
{
    static MsgDef defs[16];
    unsigned char *b = NULL;
    long len, hsize, end, pos;
    unsigned lastTs = 0;
    int lines = 0, bad = 1;
    FILE *in = fopen(infile, "rb"), *out = NULL;

    memset(defs, 0, sizeof defs);
    if (!in) return 0;
    fseek(in, 0, SEEK_END); len = ftell(in); fseek(in, 0, SEEK_SET);
    if (len >= 14 && (b = malloc(len)) && fread(b, 1, len, in) == (size_t)len) {
        hsize = b[0];
        end = hsize + (b[4] | b[5] << 8 | b[6] << 16 | (long)b[7] << 24);
        if (hsize >= 12 && memcmp(b + 8, ".FIT", 4) == 0 && end + 2 <= len && crc16(b, end + 2) == 0
            && !(hsize >= 14 && (b[12] | b[13]) && crc16(b, 14) != 0) && (out = fopen(outfile, "w"))) {
            for (pos = hsize, bad = 0; pos < end && !bad; ) {
                int h = b[pos++], local = (h & 0x80) ? (h >> 5) & 3 : h & 0x0F;
                MsgDef *d = &defs[local];
                if (!(h & 0x80) && (h & 0x40)) {                         /* definition message */
                    if (pos + 5 > end) { bad = 1; break; }
                    d->big = b[pos + 1];
                    d->global = d->big ? b[pos + 2] << 8 | b[pos + 3] : b[pos + 2] | b[pos + 3] << 8;
                    d->nfields = b[pos + 4]; pos += 5;
                    if (pos + 3 * d->nfields > end) { bad = 1; break; }
                    for (int i = 0; i < d->nfields; i++, pos += 3) { d->f[i].num = b[pos]; d->f[i].size = b[pos + 1]; d->f[i].type = b[pos + 2]; }
                    d->devsize = 0;
                    if (h & 0x20) {                                      /* developer fields: only their sizes matter */
                        int nd = pos < end ? b[pos++] : 0;
                        if (pos + 3 * nd > end) { bad = 1; break; }
                        for (int i = 0; i < nd; i++, pos += 3) d->devsize += b[pos + 1];
                    }
                    d->used = 1;
                    continue;
                }
                if (!d->used) { bad = 1; break; }
                double v[256]; char ok[256] = { 0 }, name[256] = "";
                for (int i = 0; i < d->nfields; i++) {
                    const FieldDef *fd = &d->f[i];
                    if (pos + fd->size > end) { bad = 1; break; }
                    if ((fd->type & 0x1F) == 7) {
                        if (fd->num == 0) { memcpy(name, b + pos, fd->size); name[fd->size] = 0; }
                    } else ok[fd->num] = fieldValue(b + pos, fd, d->big, &v[fd->num]);
                    pos += fd->size;
                }
                pos += d->devsize;
                if (bad || pos > end) { bad = 1; break; }
                if (h & 0x80) {                                          /* compressed timestamp: 5-bit offset on the last one */
                    lastTs += ((h & 0x1F) - (lastTs & 0x1F)) & 0x1F;
                    v[253] = lastTs; ok[253] = 1;
                } else if (ok[253]) lastTs = (unsigned)v[253];
                if (d->global == 30 && ok[0] && v[0] == 0xFFFE) ok[0] = 0;  /* weight 0xFFFE: still calculating */
                if (d->global == 30) { writeLine(out, 1, scaleCols, 11, 13, v, ok, name); lines++; }
                else if (d->global == 3) { writeLine(out, 2, profileCols, 4, 5, v, ok, name); lines++; }
            }
        }
    }
    fclose(in);
    free(b);
    if (out) fclose(out);
    if (bad || lines == 0) { if (out) remove(outfile); return 0; }
    return lines > 255 ? 255 : lines;
}
