/*
 * Stand-in for uxtheme.dll, so that the program runs under Mono on Linux: only SetWindowTheme,
 * which Forms/Controls/ListView.vb calls. No theme is applied; it returns S_OK, as Windows does
 * on success. Mono loads it as libuxtheme.so.
 */
#include <stdint.h>

int32_t SetWindowTheme(void *window, const uint16_t *subAppName, int32_t subIdList) { return 0; }
