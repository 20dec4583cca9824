/*
 * Stand-in for the native decoder that RawReader binds as dcraw.dll / dcraw64.dll: the five entry
 * points of RawReader's dcraw.cs, handing on to Debian's libraw. The structs are laid out exactly
 * as dcraw.cs marshals them (sequential, natural alignment, ANSI text).
 */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <libraw/libraw.h>

enum { Ok = 0, CannotOpenFile = 1, ErrorReadingFile = 2, NoImage = 3, InvalidArguments = 4 };
enum { HalfSize = -1 };
enum { Shot = 0, Camera = 1, Average = 2, Custom = 3 };

typedef struct {
    int64_t timeStamp;
    char cameraMake[64];
    char cameraModel[64];
    char artist[64];
    uint32_t dngVersion;
    float isoSpeed;
    float shutter;
    float aperture;
    float focalLength;
    int32_t embeddedProfile;
    int32_t rawImages;
    double pixelAspect;
    uint16_t thumbWidth, thumbHeight;
    uint16_t rawWidth, rawHeight;
    uint16_t imageWidth, imageHeight;
    uint16_t loadedImageWidth, loadedImageHeight;
    int32_t bytesPerSample;
    char filterPattern[16];
    float daylightMul[4];
    float cameraMul[4];
} IdentifyInfo;

typedef struct {
    int32_t quality;
    int32_t colorSpace;
    int32_t whiteBalance;
    float customWhiteBalance[4];
    float waveletThreshold;
    float brightness;
    float chromAbberRed;
    float chromAbberBlue;
    int32_t black;
} FilterInfo;

_Static_assert(sizeof(IdentifyInfo) == 312, "IdentifyInfo must match dcraw.cs");
_Static_assert(sizeof(FilterInfo) == 48, "FilterInfo must match dcraw.cs");

/* The picture kept between ReadImage and FreeImage, with a copy of its file (libraw reads from it). */
static libraw_data_t *kept;
static void *keptFile;
static uint16_t loadedWidth, loadedHeight;

static libraw_data_t *open_copy(const void *stream, int length, void **copy)
{
    libraw_data_t *raw = libraw_init(0);
    *copy = malloc(length);
    if (raw == NULL || *copy == NULL) {
        if (raw) libraw_close(raw);
        free(*copy);
        return NULL;
    }
    memcpy(*copy, stream, length);
    if (libraw_open_buffer(raw, *copy, length) != LIBRAW_SUCCESS) {
        libraw_close(raw);
        free(*copy);
        return NULL;
    }
    return raw;
}

static void fill_info(libraw_data_t *raw, IdentifyInfo *info)
{
    int i;
    memset(info, 0, sizeof *info);
    info->timeStamp = (int64_t)raw->other.timestamp;
    strncpy(info->cameraMake, raw->idata.make, sizeof info->cameraMake - 1);
    strncpy(info->cameraModel, raw->idata.model, sizeof info->cameraModel - 1);
    strncpy(info->artist, raw->other.artist, sizeof info->artist - 1);
    info->dngVersion = raw->idata.dng_version;
    info->isoSpeed = raw->other.iso_speed;
    info->shutter = raw->other.shutter;
    info->aperture = raw->other.aperture;
    info->focalLength = raw->other.focal_len;
    info->embeddedProfile = raw->color.profile_length > 0;
    info->rawImages = raw->idata.raw_count;
    info->pixelAspect = raw->sizes.pixel_aspect;
    info->thumbWidth = raw->thumbnail.twidth;
    info->thumbHeight = raw->thumbnail.theight;
    info->rawWidth = raw->sizes.raw_width;
    info->rawHeight = raw->sizes.raw_height;
    info->imageWidth = raw->sizes.width;
    info->imageHeight = raw->sizes.height;
    /* The label shows it as bits per sample. */
    info->bytesPerSample = raw->color.raw_bps;
    if (raw->idata.filters)
        for (i = 0; i < 16; i++)
            info->filterPattern[i] = raw->idata.cdesc[libraw_COLOR(raw, i >> 1, i & 1)];
    memcpy(info->daylightMul, raw->color.pre_mul, sizeof info->daylightMul);
    memcpy(info->cameraMul, raw->color.cam_mul, sizeof info->cameraMul);
}

int ReadIdentifyInfo(const void *stream, int32_t length, IdentifyInfo *info)
{
    void *copy;
    libraw_data_t *raw;
    if (stream == NULL || length <= 0 || info == NULL) return InvalidArguments;
    raw = open_copy(stream, length, &copy);
    if (raw == NULL) return CannotOpenFile;
    fill_info(raw, info);
    libraw_close(raw);
    free(copy);
    return Ok;
}

void FreeImage(void)
{
    if (kept) libraw_close(kept);
    free(keptFile);
    kept = NULL;
    keptFile = NULL;
}

/* Unpacks the raw picture and keeps it; at half size each 2x2 block of the pattern is one pixel. */
int ReadImage(const void *stream, int32_t length, int32_t halfSize)
{
    int shrink;
    if (stream == NULL || length <= 0) return InvalidArguments;
    FreeImage();
    kept = open_copy(stream, length, &keptFile);
    if (kept == NULL) return CannotOpenFile;
    kept->params.half_size = halfSize != 0;
    if (libraw_unpack(kept) != LIBRAW_SUCCESS) {
        FreeImage();
        return ErrorReadingFile;
    }
    shrink = kept->params.half_size && kept->idata.filters ? 1 : 0;
    loadedWidth = (kept->sizes.width + shrink) >> shrink;
    loadedHeight = (kept->sizes.height + shrink) >> shrink;
    if (kept->sizes.flip & 4) {
        uint16_t swap = loadedWidth;
        loadedWidth = loadedHeight;
        loadedHeight = swap;
    }
    return Ok;
}

int GetIdentifyInfo(IdentifyInfo *info)
{
    if (info == NULL) return InvalidArguments;
    if (kept == NULL) return NoImage;
    fill_info(kept, info);
    info->loadedImageWidth = loadedWidth;
    info->loadedImageHeight = loadedHeight;
    return Ok;
}

/* Processes the kept picture with the filter settings into packed 8-bit RGB rows. */
int GetImage(unsigned char *image, FilterInfo *filter)
{
    int error = 0;
    libraw_processed_image_t *out;
    if (image == NULL || filter == NULL) return InvalidArguments;
    if (kept == NULL) return NoImage;
    if (filter->quality == HalfSize) kept->params.half_size = 1;
    else kept->params.user_qual = filter->quality;
    kept->params.use_camera_wb = filter->whiteBalance == Shot;
    kept->params.use_auto_wb = filter->whiteBalance == Average;
    if (filter->whiteBalance == Custom) memcpy(kept->params.user_mul, filter->customWhiteBalance, sizeof kept->params.user_mul);
    else memset(kept->params.user_mul, 0, sizeof kept->params.user_mul);
    kept->params.bright = filter->brightness;
    kept->params.user_black = filter->black;
    kept->params.output_color = filter->colorSpace;
    kept->params.threshold = filter->waveletThreshold;
    kept->params.aber[0] = filter->chromAbberRed;
    kept->params.aber[2] = filter->chromAbberBlue;
    kept->params.output_bps = 8;
    if (libraw_dcraw_process(kept) != LIBRAW_SUCCESS) return ErrorReadingFile;
    out = libraw_dcraw_make_mem_image(kept, &error);
    if (out == NULL) return ErrorReadingFile;
    if (out->colors != 3 || out->bits != 8 || (long)out->width * out->height > (long)loadedWidth * loadedHeight * 5 / 3) {
        libraw_dcraw_clear_mem(out);
        return ErrorReadingFile;
    }
    memcpy(image, out->data, (size_t)out->width * out->height * 3);
    loadedWidth = out->width;
    loadedHeight = out->height;
    libraw_dcraw_clear_mem(out);
    return Ok;
}
