/* Stand-in for shell32.dll on Linux (built as libshell32.so, linked with libgdiplus).
 * FindExecutable, the program that opens a file, for q_RefFil: an executable file is its own
 * program; any other file takes the first program that /etc/mailcap names for the MIME type
 * /etc/mime.types gives its extension, looked up on PATH. Returns above 32 on success, 2 when
 * the file is missing, 31 when nothing is associated.
 * SHGetFileInfo, a file's icon, for b_AppIco: a blank placeholder icon (a libgdiplus handle,
 * which Mono's Icon.FromHandle takes), 32x32 or 16x16 with SHGFI_SMALLICON; 0 for a missing file. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>
#include <sys/stat.h>

#define MAX_PATH 260
#define SE_ERR_FNF 2
#define SE_ERR_NOASSOC 31
#define FOUND 42
#define SHGFI_SMALLICON 1
#define PIXEL_FORMAT_32BPP_ARGB 0x26200A

struct gdiplus_startup_input { unsigned int version; void *callback; int no_thread, no_codecs; };
int GdiplusStartup(unsigned long *token, const struct gdiplus_startup_input *input, void *output);
int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0,
                              void **bitmap);
int GdipCreateHICONFromBitmap(void *bitmap, void **icon);
int GdipDisposeImage(void *image);

static int mime_type(const char *ext, char *type, size_t size)
{
    FILE *f = fopen("/etc/mime.types", "r");
    char line[1024];
    int found = 0;
    if (!f) return 0;
    while (!found && fgets(line, sizeof line, f)) {
        char *save, *t = strtok_r(line, " \t\r\n", &save), *e;
        if (!t || *t == '#') continue;
        while (!found && (e = strtok_r(NULL, " \t\r\n", &save)))
            if (strcasecmp(e, ext) == 0) {
                snprintf(type, size, "%s", t);
                found = 1;
            }
    }
    fclose(f);
    return found;
}

static int on_path(const char *prog, char *out)
{
    const char *path = getenv("PATH");
    char dirs[4096], *save, *d;
    if (strchr(prog, '/')) {
        snprintf(out, MAX_PATH, "%s", prog);
        return access(out, X_OK) == 0;
    }
    snprintf(dirs, sizeof dirs, "%s", path ? path : "/usr/bin:/bin");
    for (d = strtok_r(dirs, ":", &save); d; d = strtok_r(NULL, ":", &save)) {
        snprintf(out, MAX_PATH, "%s/%s", d, prog);
        if (access(out, X_OK) == 0) return 1;
    }
    return 0;
}

static int mailcap_program(const char *type, char *out)
{
    FILE *f = fopen("/etc/mailcap", "r");
    char line[2048];
    int found = 0;
    if (!f) return 0;
    while (!found && fgets(line, sizeof line, f)) {
        char *semi = strchr(line, ';'), *cmd, *end;
        if (line[0] == '#' || !semi) continue;
        *semi = 0;
        for (end = semi; end > line && (end[-1] == ' ' || end[-1] == '\t'); ) *--end = 0;
        size_t n = strlen(line);
        int match = strcasecmp(line, type) == 0
            || (n > 2 && strcmp(line + n - 2, "/*") == 0 && strncasecmp(line, type, n - 1) == 0);
        if (!match) continue;
        cmd = semi + 1 + strspn(semi + 1, " \t");
        cmd[strcspn(cmd, " \t;\r\n")] = 0;
        found = *cmd && on_path(cmd, out);
    }
    fclose(f);
    return found;
}

static void unix_path(char *path)     /* Windows paths use "\" */
{
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '/';
}

int FindExecutable(const char *file, const char *directory, char *result)
{
    char full[MAX_PATH], type[256], prog[MAX_PATH];
    struct stat st;
    const char *dot, *slash;
    if (result) result[0] = 0;
    if (!file || !*file) return SE_ERR_FNF;
    if (file[0] != '/' && directory && *directory)
        snprintf(full, sizeof full, "%s/%s", directory, file);
    else
        snprintf(full, sizeof full, "%s", file);
    unix_path(full);
    if (stat(full, &st) != 0) return SE_ERR_FNF;
    if (S_ISREG(st.st_mode) && access(full, X_OK) == 0) {
        snprintf(result, MAX_PATH, "%s", full);
        return FOUND;
    }
    slash = strrchr(full, '/');
    dot = strrchr(full, '.');
    if (!dot || (slash && dot < slash) || !mime_type(dot + 1, type, sizeof type)
        || !mailcap_program(type, prog))
        return SE_ERR_NOASSOC;
    snprintf(result, MAX_PATH, "%s", prog);
    return FOUND;
}

/* Only hIcon, the first field of SHFILEINFO, is filled. */
void *SHGetFileInfo(const char *path, int attributes, void **info, int size, int flags)
{
    static unsigned long token;
    struct gdiplus_startup_input input = { 1, NULL, 0, 0 };
    void *hooks[2], *bitmap = NULL, *icon = NULL;
    char full[MAX_PATH];
    int side = (flags & SHGFI_SMALLICON) ? 16 : 32;
    struct stat st;
    (void)attributes; (void)size;
    if (!path) return NULL;
    snprintf(full, sizeof full, "%s", path);
    unix_path(full);
    if (stat(full, &st) != 0) return NULL;
    if (!token && GdiplusStartup(&token, &input, hooks) != 0) return NULL;
    if (GdipCreateBitmapFromScan0(side, side, 0, PIXEL_FORMAT_32BPP_ARGB, NULL, &bitmap) != 0)
        return NULL;
    if (GdipCreateHICONFromBitmap(bitmap, &icon) != 0) icon = NULL;
    GdipDisposeImage(bitmap);
    if (!icon) return NULL;
    info[0] = icon;
    return (void *)1;
}
