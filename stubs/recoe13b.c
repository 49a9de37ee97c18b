/* Stand-in for recoe13b.dll, the E13B OCR kernel, built into librecoe13b.so by the program's build.
   libgdiplus decodes the image, read as black and white. Lines are bands of inked rows, characters
   runs of inked columns, each named by the closest of the coarse 7x9 shapes below. The symbols read
   as T (transit), A (amount), U (on-us) and D (dash) unless E13BPARAM_SYMBOL1 to 4 say otherwise. */
#include <stdlib.h>
#include <string.h>

enum { NORESOURCE = -2, INVALIDHANDLE = -3, INVALIDDIB = -4, INVALIDLINE = -5, INVALIDPARAMETER = -6 };
enum { E13BPARAM_RECOGNIZESPACE = 1, E13BPARAM_SYMBOL1 = 4, E13BPARAM_MULTISPECTRAL = 9 };
typedef struct { int Top, Left, Right, Bottom; } E13B_RECT;
typedef struct { unsigned int version; void *debug; int noThread, noCodecs; } StartupInput;
int GdiplusStartup(unsigned long *token, const StartupInput *input, void *output);
int GdipCreateBitmapFromFile(const unsigned short *name, void **bitmap);
int GdipGetImageWidth(void *image, unsigned int *width);
int GdipGetImageHeight(void *image, unsigned int *height);
int GdipBitmapGetPixel(void *bitmap, int x, int y, unsigned int *argb);
int GdipDisposeImage(void *image);

/* 0 to 9, then the four symbols: nine rows of seven bits, the top row and left column first. */
static const long long shapes[14] = {
    0x3ec78f1e3c78f1be, 0x702040810387cf9f, 0x7f02040ff810207f, 0x7e040813f060c1ff, 0x60c183264fe18306,
    0x7f810207e060c1fe, 0x7f810207fc3870ff, 0x7f061860c183060c, 0x3e4489f7fc78f1ff, 0x7f83060ff060c183,
    0x60c19f3ffcf9f060, 0x63c78ff80ff8f1e3, 0x6cd9bf7ffdfbf66c, 0x78f1e3fff1e3c78f};

typedef struct { int length; char *chars; float *confidences; E13B_RECT *rects; } Row;
typedef struct { int open, param[10], lines; Row *row; } Task;
typedef struct { int width, height; unsigned char *ink; } Image;
static Task tasks[16];
static Image *images[64];
static unsigned long token;

static Task *task(int handle) {
    return handle > 0 && handle <= 16 && tasks[handle - 1].open ? &tasks[handle - 1] : NULL;
}

static Image *image(int handle) {
    return handle > 0 && handle <= 64 ? images[handle - 1] : NULL;
}

static void clear(Task *t) {
    for (int i = 0; i < t->lines; i++) free(t->row[i].chars), free(t->row[i].confidences), free(t->row[i].rects);
    free(t->row);
    t->row = NULL, t->lines = 0;
}

int E13B_Init(const char *Name, const char *Key, int *Session) {
    StartupInput input = {1, NULL, 0, 0};
    if (Key) return INVALIDPARAMETER; /* no list of valid keys */
    if (!token && GdiplusStartup(&token, &input, NULL)) return NORESOURCE;
    for (int i = 0; i < 16; i++)
        if (!tasks[i].open) {
            tasks[i] = (Task){1, {0, 0, 0, 0, 'T', 'A', 'U', 'D'}};
            *Session = i + 1;
            return 0;
        }
    return NORESOURCE;
}

int E13B_Done(int Session) {
    Task *t = task(Session);
    if (!t) return INVALIDHANDLE;
    clear(t);
    t->open = 0;
    return 0;
}

int E13B_SetParameter(int Session, int ParameterID, int ParameterValue) {
    Task *t = task(Session);
    if (!t) return INVALIDHANDLE;
    if (ParameterID < E13BPARAM_RECOGNIZESPACE || ParameterID > E13BPARAM_MULTISPECTRAL) return INVALIDPARAMETER;
    t->param[ParameterID] = ParameterValue;
    return 0;
}

/* Keeps a libgdiplus bitmap as black and white and gives its DIB handle. */
static int take(void *bitmap) {
    unsigned int width, height, argb, handle = 0;
    while (handle < 64 && images[handle]) handle++;
    if (handle == 64) return NORESOURCE;
    GdipGetImageWidth(bitmap, &width), GdipGetImageHeight(bitmap, &height);
    Image *i = images[handle] = malloc(sizeof(Image));
    *i = (Image){width, height, malloc(width * height)};
    for (unsigned int p = 0; p < width * height; p++) {
        GdipBitmapGetPixel(bitmap, p % width, p / width, &argb);
        i->ink[p] = (argb & 255) + (argb >> 8 & 255) + (argb >> 16 & 255) < 384;
    }
    return handle + 1;
}

int E13B_LoadImage(int Session, const char *FileName) {
    unsigned short name[4096], *w = name;
    void *bitmap;
    if (!task(Session)) return INVALIDHANDLE;
    while (*FileName && w < name + 4095) { /* UTF-8 to the UTF-16 that GDI+ takes */
        unsigned int c = (unsigned char)*FileName++, more = c >= 0xe0 ? 2 : c >= 0xc0;
        for (c &= more ? 0x3f >> more : 0x7f; more-- && *FileName;) c = c << 6 | (*FileName++ & 0x3f);
        *w++ = c;
    }
    *w = 0;
    if (GdipCreateBitmapFromFile(name, &bitmap)) return INVALIDPARAMETER;
    int handle = take(bitmap);
    GdipDisposeImage(bitmap);
    return handle;
}

/* Under Mono, Bitmap.GetHbitmap gives a libgdiplus bitmap. */
int E13B_ImportImage(int SessionHandle, int HandleBitmap, int HandlePalette) {
    if (!task(SessionHandle)) return INVALIDHANDLE;
    return HandleBitmap ? take((void *)(long)HandleBitmap) : INVALIDDIB;
}

void E13B_FreeImage(int Session, int DIBHandle) {
    Image *i = image(DIBHandle);
    if (task(Session) && i) free(i->ink), free(i), images[DIBHandle - 1] = NULL;
}

static int inked(Image *i, int left, int top, int right, int bottom) {
    for (int y = top; y <= bottom; y++)
        for (int x = left; x <= right; x++)
            if (i->ink[y * i->width + x]) return 1;
    return 0;
}

/* Names the character in rect r by the shape that agrees with it in most grid cells. */
static void name(Task *t, Image *i, E13B_RECT r, char *c, float *confidence) {
    int best = -1, width = r.Right - r.Left + 1, height = r.Bottom - r.Top + 1;
    for (int k = 0; k < 14; k++) {
        int agree = 0;
        for (int cell = 0; cell < 63; cell++)
            agree += (shapes[k] >> (62 - cell) & 1) == i->ink[(r.Top + (cell / 7 * 2 + 1) * height / 18) * i->width +
                                                              r.Left + (cell % 7 * 2 + 1) * width / 14];
        if (agree > best) best = agree, *c = k < 10 ? '0' + k : t->param[E13BPARAM_SYMBOL1 + k - 10];
    }
    *confidence = best / 63.0f;
}

static void read_line(Task *t, Image *i, int top, int bottom) {
    Row *row = &t->row[t->lines++];
    *row = (Row){0, calloc(i->width + 1, 1), malloc(i->width * sizeof(float)), malloc(i->width * sizeof(E13B_RECT))};
    for (int x = 0, last = -1, wide = 0; x < i->width; x++) {
        if (!inked(i, x, top, x, bottom)) continue;
        E13B_RECT r = {top, x, x, bottom};
        while (r.Right + 1 < i->width && inked(i, r.Right + 1, top, r.Right + 1, bottom)) r.Right++;
        while (!inked(i, r.Left, r.Top, r.Right, r.Top)) r.Top++;
        while (!inked(i, r.Left, r.Bottom, r.Right, r.Bottom)) r.Bottom--;
        if (t->param[E13BPARAM_RECOGNIZESPACE] && last >= 0 && x - last > wide) { /* a gap at least as wide as the character before */
            row->chars[row->length] = ' ', row->confidences[row->length] = 1;
            row->rects[row->length++] = (E13B_RECT){top, last + 1, x - 1, bottom};
        }
        row->rects[row->length] = r;
        name(t, i, r, &row->chars[row->length], &row->confidences[row->length]);
        row->length++;
        x = last = r.Right, wide = r.Right - r.Left + 1;
    }
}

int E13B_Read(int Session, int DIBHandle, int SingleLine) {
    Task *t = task(Session);
    Image *i = image(DIBHandle);
    if (!t) return INVALIDHANDLE;
    if (!i) return INVALIDDIB;
    clear(t);
    t->row = malloc((i->height / 2 + 1) * sizeof(Row));
    if (SingleLine) read_line(t, i, 0, i->height - 1);
    else
        for (int y = 0, top; y < i->height; y++)
            if (inked(i, 0, y, i->width - 1, y)) {
                for (top = y; y + 1 < i->height && inked(i, 0, y + 1, i->width - 1, y + 1); y++) {}
                read_line(t, i, top, y);
            }
    return 0;
}

int E13B_ResultLinesCount(int Session, int *Lines) {
    Task *t = task(Session);
    if (!t) return INVALIDHANDLE;
    *Lines = t->lines;
    return 0;
}

static int result(int session, int line, Row **row) {
    Task *t = task(session);
    if (!t) return INVALIDHANDLE;
    if (line < 0 || line >= t->lines) return INVALIDLINE;
    *row = &t->row[line];
    return 0;
}

int E13B_ResultLineLength(int Session, int Line, int *Length) {
    Row *row;
    int code = result(Session, Line, &row);
    if (!code) *Length = row->length;
    return code;
}

int E13B_ResultLineChars(int Session, int Line, char *Buffer) {
    Row *row;
    int code = result(Session, Line, &row);
    if (!code) memcpy(Buffer, row->chars, row->length + 1);
    return code;
}

int E13B_ResultLineConfidences(int Session, int Line, float *Buffer) {
    Row *row;
    int code = result(Session, Line, &row);
    if (!code) memcpy(Buffer, row->confidences, row->length * sizeof(float));
    return code;
}

int E13B_ResultLineRects(int Session, int Line, E13B_RECT *Buffer) {
    Row *row;
    int code = result(Session, Line, &row);
    if (!code) memcpy(Buffer, row->rects, row->length * sizeof(E13B_RECT));
    return code;
}
