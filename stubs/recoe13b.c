/* Stand-in for recoe13b.dll, the E13B OCR kernel, which can't be had here. The program's build
   compiles it into librecoe13b.so. Images are decoded by libgdiplus and read as black and white;
   lines are bands of inked rows, characters runs of inked columns, each named by its best match
   among the coarse 7x9 shapes below. Symbols read as T (transit), A (amount), U (on-us), D (dash)
   unless E13BPARAM_SYMBOL1 to 4 say otherwise. */
#include <stdlib.h>
#include <string.h>

typedef struct { int Top, Left, Right, Bottom; } E13B_RECT;
typedef struct { unsigned int version; void *debug; int noThread, noCodecs; } StartupInput;
int GdiplusStartup(unsigned long *token, const StartupInput *input, void *output);
int GdipCreateBitmapFromFile(const unsigned short *name, void **bitmap);
int GdipGetImageWidth(void *image, unsigned int *width);
int GdipGetImageHeight(void *image, unsigned int *height);
int GdipBitmapGetPixel(void *bitmap, int x, int y, unsigned int *argb);
int GdipDisposeImage(void *image);

/* One row a byte, bit 6 the left column: 0 to 9, then the four symbols. */
static const unsigned char shapes[14][9] = {
    {0x3e, 0x63, 0x63, 0x63, 0x63, 0x63, 0x63, 0x63, 0x3e}, {0x70, 0x10, 0x10, 0x10, 0x10, 0x1c, 0x1f, 0x1f, 0x1f},
    {0x7f, 0x01, 0x01, 0x01, 0x7f, 0x40, 0x40, 0x40, 0x7f}, {0x7e, 0x02, 0x02, 0x02, 0x3f, 0x03, 0x03, 0x03, 0x7f},
    {0x60, 0x60, 0x60, 0x64, 0x64, 0x7f, 0x06, 0x06, 0x06}, {0x7f, 0x40, 0x40, 0x40, 0x7e, 0x03, 0x03, 0x03, 0x7e},
    {0x7f, 0x40, 0x40, 0x40, 0x7f, 0x61, 0x61, 0x61, 0x7f}, {0x7f, 0x03, 0x06, 0x0c, 0x0c, 0x0c, 0x0c, 0x0c, 0x0c},
    {0x3e, 0x22, 0x22, 0x3e, 0x7f, 0x63, 0x63, 0x63, 0x7f}, {0x7f, 0x41, 0x41, 0x41, 0x7f, 0x03, 0x03, 0x03, 0x03},
    {0x60, 0x60, 0x67, 0x67, 0x7f, 0x67, 0x67, 0x60, 0x60}, {0x63, 0x63, 0x63, 0x7f, 0x00, 0x7f, 0x63, 0x63, 0x63},
    {0x6c, 0x6c, 0x6f, 0x6f, 0x7f, 0x6f, 0x6f, 0x6c, 0x6c}, {0x78, 0x78, 0x78, 0x7f, 0x7f, 0x0f, 0x0f, 0x0f, 0x0f}};

typedef struct { int length; char *chars; float *confidences; E13B_RECT *rects; } Row;
typedef struct { int open, param[10], lines; Row *row; } Task;
typedef struct { int width, height; unsigned char *ink; } Image;
static Task sessions[16];
static Image *images[64];
static unsigned long token;

static Task *session(int handle) {
    return handle > 0 && handle <= 16 && sessions[handle - 1].open ? &sessions[handle - 1] : NULL;
}

static void clear(Task *s) {
    for (int i = 0; i < s->lines; i++) {
        free(s->row[i].chars); free(s->row[i].confidences); free(s->row[i].rects);
    }
    free(s->row); s->row = NULL; s->lines = 0;
}

int E13B_Init(const char *Name, const char *Key, int *Session) {
    StartupInput input = {1, NULL, 0, 0};
    if (Key) return -6;
    if (!token && GdiplusStartup(&token, &input, NULL)) return -2;
    for (int i = 0; i < 16; i++)
        if (!sessions[i].open) {
            memset(&sessions[i], 0, sizeof sessions[i]);
            sessions[i].open = 1;
            sessions[i].param[4] = 'T'; sessions[i].param[5] = 'A'; sessions[i].param[6] = 'U'; sessions[i].param[7] = 'D';
            *Session = i + 1;
            return 0;
        }
    return -2;
}

int E13B_Done(int Session) {
    Task *s = session(Session);
    if (!s) return -3;
    clear(s);
    s->open = 0;
    return 0;
}

int E13B_SetParameter(int Session, int ParameterID, int ParameterValue) {
    Task *s = session(Session);
    if (!s) return -3;
    if (ParameterID < 1 || ParameterID > 9) return -6;
    s->param[ParameterID] = ParameterValue;
    return 0;
}

/* Turns a libgdiplus bitmap into a black and white image and returns its DIB handle. */
static int take(void *bitmap) {
    unsigned int width, height, argb;
    int handle = 0;
    while (handle < 64 && images[handle]) handle++;
    if (handle == 64) return -2;
    GdipGetImageWidth(bitmap, &width); GdipGetImageHeight(bitmap, &height);
    Image *image = images[handle] = malloc(sizeof(Image));
    image->width = width; image->height = height;
    image->ink = malloc(width * height);
    for (unsigned int y = 0; y < height; y++)
        for (unsigned int x = 0; x < width; x++) {
            GdipBitmapGetPixel(bitmap, x, y, &argb);
            image->ink[y * width + x] = (argb & 0xff) + (argb >> 8 & 0xff) + (argb >> 16 & 0xff) < 384;
        }
    return handle + 1;
}

int E13B_LoadImage(int Session, const char *FileName) {
    unsigned short name[4096], *w = name;
    void *bitmap;
    if (!session(Session)) return -3;
    /* UTF-8 to UTF-16, as GDI+ takes file names */
    while (*FileName && w < name + 4095) {
        unsigned int c = (unsigned char)*FileName++, more = c >= 0xe0 ? 2 : c >= 0xc0;
        if (more) c &= more == 2 ? 0x0f : 0x1f;
        while (more-- && *FileName) c = c << 6 | (*FileName++ & 0x3f);
        *w++ = c;
    }
    *w = 0;
    if (GdipCreateBitmapFromFile(name, &bitmap)) return -6;
    int handle = take(bitmap);
    GdipDisposeImage(bitmap);
    return handle;
}

/* Under Mono, Bitmap.GetHbitmap gives a libgdiplus bitmap. */
int E13B_ImportImage(int SessionHandle, int HandleBitmap, int HandlePalette) {
    if (!session(SessionHandle)) return -3;
    return HandleBitmap ? take((void *)(long)HandleBitmap) : -4;
}

void E13B_FreeImage(int Session, int DIBHandle) {
    if (session(Session) && DIBHandle > 0 && DIBHandle <= 64 && images[DIBHandle - 1]) {
        free(images[DIBHandle - 1]->ink); free(images[DIBHandle - 1]);
        images[DIBHandle - 1] = NULL;
    }
}

static int inked(Image *image, int left, int top, int right, int bottom) {
    for (int y = top; y <= bottom; y++)
        for (int x = left; x <= right; x++)
            if (image->ink[y * image->width + x]) return 1;
    return 0;
}

/* Names the character in the box by the shape whose grid agrees in most cells. */
static void name(Task *s, Image *image, E13B_RECT *r, char *c, float *confidence) {
    int best = -1, width = r->Right - r->Left + 1, height = r->Bottom - r->Top + 1;
    for (int k = 0; k < 14; k++) {
        int agree = 0;
        for (int gy = 0; gy < 9; gy++)
            for (int gx = 0; gx < 7; gx++)
                agree += (shapes[k][gy] >> (6 - gx) & 1) ==
                         image->ink[(r->Top + (2 * gy + 1) * height / 18) * image->width + r->Left + (2 * gx + 1) * width / 14];
        if (agree > best) {
            best = agree;
            *c = k < 10 ? '0' + k : s->param[k - 6];
        }
    }
    *confidence = best / 63.0f;
}

static void read_line(Task *s, Image *image, int top, int bottom) {
    Row *line = &s->row[s->lines++];
    line->length = 0;
    line->chars = malloc(image->width + 1);
    line->confidences = malloc(image->width * sizeof(float));
    line->rects = malloc(image->width * sizeof(E13B_RECT));
    for (int x = 0, last = -1; x < image->width; x++) {
        if (!inked(image, x, top, x, bottom)) continue;
        E13B_RECT r = {top, x, x, bottom};
        while (r.Right + 1 < image->width && inked(image, r.Right + 1, top, r.Right + 1, bottom)) r.Right++;
        while (!inked(image, r.Left, r.Top, r.Right, r.Top)) r.Top++;
        while (!inked(image, r.Left, r.Bottom, r.Right, r.Bottom)) r.Bottom--;
        if (s->param[1] && last >= 0 && x - last - 1 >= line->rects[line->length - 1].Right - line->rects[line->length - 1].Left + 1) {
            line->chars[line->length] = ' ';
            line->confidences[line->length] = 1;
            line->rects[line->length++] = (E13B_RECT){top, last + 1, x - 1, bottom};
        }
        line->rects[line->length] = r;
        name(s, image, &r, &line->chars[line->length], &line->confidences[line->length]);
        line->length++;
        x = last = r.Right;
    }
}

int E13B_Read(int Session, int DIBHandle, int SingleLine) {
    Task *s = session(Session);
    if (!s) return -3;
    if (DIBHandle < 1 || DIBHandle > 64 || !images[DIBHandle - 1]) return -4;
    Image *image = images[DIBHandle - 1];
    clear(s);
    s->row = malloc((image->height / 2 + 1) * sizeof(Row));
    if (SingleLine) read_line(s, image, 0, image->height - 1);
    else
        for (int y = 0, top; y < image->height; y++)
            if (inked(image, 0, y, image->width - 1, y)) {
                for (top = y; y + 1 < image->height && inked(image, 0, y + 1, image->width - 1, y + 1); y++) {}
                read_line(s, image, top, y);
            }
    return 0;
}

static Row *result(int Session, int index, int *code) {
    Task *s = session(Session);
    *code = !s ? -3 : index < 0 || index >= s->lines ? -5 : 0;
    return *code ? NULL : &s->row[index];
}

int E13B_ResultLinesCount(int Session, int *Lines) {
    Task *s = session(Session);
    if (!s) return -3;
    *Lines = s->lines;
    return 0;
}

int E13B_ResultLineLength(int Session, int Line, int *Length) {
    int code;
    Row *l = result(Session, Line, &code);
    if (l) *Length = l->length;
    return code;
}

int E13B_ResultLineChars(int Session, int Line, char *Buffer) {
    int code;
    Row *l = result(Session, Line, &code);
    if (l) memcpy(Buffer, l->chars, l->length), Buffer[l->length] = 0;
    return code;
}

int E13B_ResultLineConfidences(int Session, int Line, float *Buffer) {
    int code;
    Row *l = result(Session, Line, &code);
    if (l) memcpy(Buffer, l->confidences, l->length * sizeof(float));
    return code;
}

int E13B_ResultLineRects(int Session, int Line, E13B_RECT *Buffer) {
    int code;
    Row *l = result(Session, Line, &code);
    if (l) memcpy(Buffer, l->rects, l->length * sizeof(E13B_RECT));
    return code;
}
