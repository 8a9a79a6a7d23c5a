/* Stand-in for the user32.dll window placement calls of SELVEREN.Aspect.Desktop (HM.Galtenix
 * WindowPlacement), built as libuser32.so and mapped by a Mono dllmap. There is no window manager
 * behind it: each window handle keeps the last placement set on it, and a handle with none reads
 * as a normal window at the origin. */
#include <stdint.h>
#include <string.h>

#define SW_SHOWNORMAL 1
#define MAX_WINDOWS 64

typedef struct {
    int32_t length, flags, showCmd;
    int32_t minX, minY, maxX, maxY;
    int32_t left, top, right, bottom;
} WINDOWPLACEMENT;

static struct { intptr_t handle; WINDOWPLACEMENT placement; } windows[MAX_WINDOWS];
static int count;

static int find(intptr_t handle)
{
    for (int i = 0; i < count; i++)
        if (windows[i].handle == handle)
            return i;
    return -1;
}

int32_t GetWindowPlacement(intptr_t handle, WINDOWPLACEMENT *placement)
{
    int i = find(handle);
    if (i >= 0) {
        *placement = windows[i].placement;
    } else {
        memset(placement, 0, sizeof *placement);
        placement->showCmd = SW_SHOWNORMAL;
    }
    placement->length = sizeof *placement;
    return 1;
}

int32_t SetWindowPlacement(intptr_t handle, const WINDOWPLACEMENT *placement)
{
    if (placement->length != (int32_t) sizeof *placement)
        return 0;
    int i = find(handle);
    if (i < 0) {
        if (count == MAX_WINDOWS)
            return 0;
        i = count++;
        windows[i].handle = handle;
    }
    windows[i].placement = *placement;
    return 1;
}
