/* Stand-in for mpr.dll on Linux (built as libmpr.so): a plain table of mapped network drives for
 * b_NetDrvOnn and b_NetDrvOff. Nothing is mounted; the table lives as long as the process. */
#include <string.h>
#include <strings.h>

#define NO_ERROR 0
#define ERROR_ALREADY_ASSIGNED 85
#define ERROR_NOT_CONNECTED 2250
#define SLOTS 26

static char mapped[SLOTS][64];

static int find(const char *name)
{
    for (int i = 0; i < SLOTS; i++)
        if (mapped[i][0] && strcasecmp(mapped[i], name) == 0) return i;
    return -1;
}

int WNetAddConnectionA(const char *remote, const char *password, const char *local)
{
    (void)remote; (void)password;
    if (!local || !*local) return ERROR_NOT_CONNECTED;
    if (find(local) >= 0) return ERROR_ALREADY_ASSIGNED;
    for (int i = 0; i < SLOTS; i++)
        if (!mapped[i][0]) {
            strncpy(mapped[i], local, sizeof mapped[i] - 1);
            return NO_ERROR;
        }
    return ERROR_ALREADY_ASSIGNED;
}

int WNetCancelConnectionA(const char *name, int force)
{
    (void)force;
    int i = name ? find(name) : -1;
    if (i < 0) return ERROR_NOT_CONNECTED;
    mapped[i][0] = 0;
    return NO_ERROR;
}
