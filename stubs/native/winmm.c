/*
 * winmm.dll の代替 (stand-in): timeGetTime だけ。
 * Windows と同じく、システム起動からのミリ秒を 32 ビットで返す (約 49.7 日で一周する)。
 * ビルド: layout/Layout.csproj が out/libwinmm.so にする。
 */
#include <stdint.h>
#include <time.h>

uint32_t timeGetTime(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint32_t)((uint64_t)ts.tv_sec * 1000u + (uint64_t)ts.tv_nsec / 1000000u);
}
