/* Stand-in for shlwapi.dll on Linux (built as libshlwapi.so): StrCmpLogicalW, the natural-order
 * compare that LogicalStringComparer calls for SortStrings kind 2. Runs of digits compare by
 * numeric value ("file2" < "file10"), other characters without regard to case. */
#include <stdint.h>
#include <wctype.h>

static int digit(uint16_t c) { return c >= '0' && c <= '9'; }

int StrCmpLogicalW(const uint16_t *x, const uint16_t *y)
{
    if (!x || !y) return x ? 1 : (y ? -1 : 0);
    while (*x && *y) {
        if (digit(*x) && digit(*y)) {
            const uint16_t *ex = x, *ey = y;
            while (*x == '0') x++;
            while (*y == '0') y++;
            const uint16_t *sx = x, *sy = y;
            while (digit(*x)) x++;
            while (digit(*y)) y++;
            if (x - sx != y - sy) return x - sx < y - sy ? -1 : 1;      /* fewer digits: smaller */
            for (; sx < x; sx++, sy++)
                if (*sx != *sy) return *sx < *sy ? -1 : 1;
            if (sx - ex != sy - ey) return sx - ex < sy - ey ? -1 : 1;  /* same value: fewer zeros first */
        } else {
            wint_t a = towlower(*x++), b = towlower(*y++);
            if (a != b) return a < b ? -1 : 1;
        }
    }
    return *x ? 1 : (*y ? -1 : 0);
}
