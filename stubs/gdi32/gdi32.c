/* Stand-in for the gdi32.dll DeleteObject call of SELVEREN.Aspect.Desktop (ImageUtilities), built as
 * libgdi32.so and mapped by a Mono dllmap. Under Mono, Bitmap.GetHbitmap hands out a libgdiplus image
 * rather than a GDI bitmap, so deleting the handle disposes of that image. */
#include <stdint.h>

int GdipDisposeImage(void *image);

int32_t DeleteObject(void *handle)
{
    return GdipDisposeImage(handle) == 0;
}
