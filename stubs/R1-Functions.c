/*
 * Stand-in for R1-Functions.dll, the native face-recognition engine, which no registry serves.
 * It is not the engine: a template here is a coarse profile of the image file's bytes, so two
 * copies of one photo match best and other photos score lower. Built to libR1-Functions.so,
 * where Mono finds it for Lib "R1-Functions.dll". Only the members that the programs call.
 */
#include <string.h>

#define TEMPLATE_SIZE 512
#define HEADER_SIZE 8          /* four eye coordinates, 16 bits each, 0 when not given */
#define MAX_SCORE 10000

static char last_error[256] = "";
static unsigned char probe[TEMPLATE_SIZE];

static int fail(const char *message)
{
    strncpy(last_error, message, sizeof(last_error) - 1);
    return -1;
}

static int is_image(const unsigned char *b, int n)
{
    if (b == NULL || n < 8) return 0;
    if (b[0] == 0xFF && b[1] == 0xD8 && b[2] == 0xFF) return 1;                    /* JPEG */
    if (memcmp(b, "\x89PNG\r\n\x1a\n", 8) == 0) return 1;                          /* PNG */
    if (b[0] == 'B' && b[1] == 'M') return 1;                                       /* BMP */
    if (memcmp(b, "GIF87a", 6) == 0 || memcmp(b, "GIF89a", 6) == 0) return 1;      /* GIF */
    return 0;
}

/* Each profile byte is the mean of one equal slice of the file, so the template follows the
   whole content and not only its first bytes. */
static int make_template(const unsigned char *image, int imageLen, unsigned char *tmpl, const int *eyes)
{
    int bins = TEMPLATE_SIZE - HEADER_SIZE;
    int i;
    if (!is_image(image, imageLen)) return fail("Error converting image");
    for (i = 0; i < 4; i++) {
        int v = eyes ? eyes[i] : 0;
        tmpl[2 * i] = (unsigned char)(v & 0xFF);
        tmpl[2 * i + 1] = (unsigned char)((v >> 8) & 0xFF);
    }
    for (i = 0; i < bins; i++) {
        long from = (long)i * imageLen / bins, to = (long)(i + 1) * imageLen / bins, k;
        unsigned long sum = 0;
        if (to <= from) to = from + 1;
        for (k = from; k < to && k < imageLen; k++) sum += image[k];
        tmpl[HEADER_SIZE + i] = (unsigned char)(sum / (unsigned long)(to - from));
    }
    return 0;
}

static int similarity(const unsigned char *a, const unsigned char *b)
{
    long diff = 0;
    int i;
    for (i = HEADER_SIZE; i < TEMPLATE_SIZE; i++) diff += a[i] > b[i] ? a[i] - b[i] : b[i] - a[i];
    return (int)(MAX_SCORE - diff * MAX_SCORE / (255L * (TEMPLATE_SIZE - HEADER_SIZE)));
}

void R1Function_Initialize(void)
{
    last_error[0] = '\0';
    memset(probe, 0, sizeof(probe));
}

int R1Function_TemplateSize(void)
{
    return TEMPLATE_SIZE;
}

void R1Function_GetLastError(char *errMsg, int errMsgLen)
{
    int n = (int)strlen(last_error);
    if (errMsg == NULL || errMsgLen <= 0) return;
    if (n > errMsgLen) n = errMsgLen;
    memcpy(errMsg, last_error, n);
    if (n < errMsgLen) errMsg[n] = '\0';
}

int R1Function_Extract(const unsigned char *image, int imageLen, unsigned char *tmpl, int *templateSize)
{
    if (make_template(image, imageLen, tmpl, NULL) != 0) return -1;
    *templateSize = TEMPLATE_SIZE;
    return 0;
}

int R1Function_ExtractWithEyes(const unsigned char *image, int imageLen, unsigned char *tmpl, int *templateSize,
                               int leftEyeX, int leftEyeY, int rightEyeX, int rightEyeY)
{
    int eyes[4] = { leftEyeX, leftEyeY, rightEyeX, rightEyeY };
    if (make_template(image, imageLen, tmpl, eyes) != 0) return -1;
    *templateSize = TEMPLATE_SIZE;
    return 0;
}

int R1Function_ResetMatcher(const unsigned char *tmpl, int templateSize)
{
    if (tmpl == NULL || templateSize < 1 || templateSize > TEMPLATE_SIZE) return fail("Invalid template size");
    memset(probe, 0, sizeof(probe));
    memcpy(probe, tmpl, templateSize);
    return 0;
}

int R1Function_Compare(const unsigned char *image1, int imageLen1, const unsigned char *image2, int imageLen2, int *score)
{
    unsigned char t1[TEMPLATE_SIZE], t2[TEMPLATE_SIZE];
    if (make_template(image1, imageLen1, t1, NULL) != 0) return -1;
    if (make_template(image2, imageLen2, t2, NULL) != 0) return -1;
    *score = similarity(t1, t2);
    return 0;
}
