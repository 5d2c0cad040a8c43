/* Stand-in for the Windows shell: SHGetFileInfoW and ExtractIconExW of shell32.dll and
 * DestroyIcon of user32.dll, for running VbPowerPack under Mono on Linux. stubs/run builds it
 * into libshell32.so and libuser32.so, which Mono loads in place of those DLLs.
 * Under Mono an HICON is a libgdiplus image, so the icons are made with libgdiplus (which
 * Mono's System.Drawing has started): folder and file icons come from the Adwaita icon theme
 * through the shared MIME database, and an executable's own icon is taken out with icoutils'
 * wrestool. */
#include <iconv.h>
#include <pthread.h>
#include <spawn.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <fcntl.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

#define ICON_THEME "/usr/share/icons/Adwaita"
#define MIME_DIR "/usr/share/mime"
#define SHGFI_ICON 0x100
#define SHGFI_SMALLICON 0x1
#define SHGFI_OPENICON 0x2

typedef void *GpImage;
extern int GdipCreateBitmapFromFile(const uint16_t *file, GpImage *image);
extern int GdipGetImageThumbnail(GpImage image, unsigned width, unsigned height, GpImage *thumb,
                                 void *callback, void *data);
extern int GdipDisposeImage(GpImage image);
extern char **environ;

/* The icons handed out and not yet destroyed. */
static GpImage *held;
static size_t held_count, held_size;
static pthread_mutex_t held_lock = PTHREAD_MUTEX_INITIALIZER;

static void hold(GpImage image)
{
    pthread_mutex_lock(&held_lock);
    if (held_count == held_size) {
        held_size = held_size ? held_size * 2 : 64;
        held = realloc(held, held_size * sizeof *held);
    }
    held[held_count++] = image;
    pthread_mutex_unlock(&held_lock);
}

/* Converts in_len bytes of text between encodings into a NUL-terminated string; the caller
 * frees the result. */
static char *convert(const char *to, const char *from, const char *in, size_t in_len)
{
    size_t out_len = in_len * 2 + 4;
    char *out = calloc(out_len, 1), *o = out, *i = (char *)in;
    iconv_t cd = iconv_open(to, from);
    out_len -= 4;
    iconv(cd, &i, &in_len, &o, &out_len);
    iconv_close(cd);
    return out;
}

static char *path_from_wide(const uint16_t *wide)
{
    size_t n = 0;
    while (wide[n])
        n++;
    char *path = convert("UTF-8", "UTF-16LE", (const char *)wide, n * 2);
    for (char *c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    return path;
}

static GpImage load_image(const char *path)
{
    uint16_t *wide = (uint16_t *)convert("UTF-16LE", "UTF-8", path, strlen(path));
    GpImage image = NULL;
    if (GdipCreateBitmapFromFile(wide, &image) != 0)
        image = NULL;
    free(wide);
    return image;
}

static GpImage load_theme_icon(int size, const char *context, const char *name)
{
    char path[512];
    snprintf(path, sizeof path, ICON_THEME "/%dx%d/%s/%s.png", size, size, context, name);
    return load_image(path);
}

/* Finds the icon name of a file's MIME type: its extension in globs2, then that type's
 * generic-icons entry, else <media>-x-generic. Gives 0 when no type is found. */
static int mime_icon_name(const char *path, char *icon, size_t icon_size)
{
    const char *base = strrchr(path, '/'), *ext = strrchr(base ? base : path, '.');
    char line[512], type[256] = "";
    FILE *f;
    if (!ext || !(f = fopen(MIME_DIR "/globs2", "r")))
        return 0;
    while (!type[0] && fgets(line, sizeof line, f)) {
        char *t = strchr(line, ':'), *pattern = t ? strchr(t + 1, ':') : NULL;
        if (!pattern || pattern[1] != '*')
            continue;
        *pattern++ = '\0';
        pattern[strcspn(pattern, ":\n")] = '\0';
        if (strcasecmp(pattern + 1, ext) == 0)
            snprintf(type, sizeof type, "%s", t + 1);
    }
    fclose(f);
    if (!type[0])
        return 0;
    snprintf(icon, icon_size, "%.*s-x-generic", (int)strcspn(type, "/"), type);
    if ((f = fopen(MIME_DIR "/generic-icons", "r"))) {
        size_t n = strlen(type);
        while (fgets(line, sizeof line, f))
            if (strncmp(line, type, n) == 0 && line[n] == ':') {
                line[strcspn(line, "\n")] = '\0';
                snprintf(icon, icon_size, "%s", line + n + 1);
                break;
            }
        fclose(f);
    }
    return 1;
}

int SHGetFileInfoW(const uint16_t *wide_path, uint32_t attributes, void *info, uint32_t size,
                   uint32_t flags)
{
    char *path = path_from_wide(wide_path), icon[256];
    struct stat st;
    GpImage image = NULL;
    int pixels = (flags & SHGFI_SMALLICON) ? 16 : 32, found = stat(path, &st) == 0;

    if (found && (flags & SHGFI_ICON)) {
        if (S_ISDIR(st.st_mode))
            image = load_theme_icon(pixels, "places", (flags & SHGFI_OPENICON) ? "folder-open" : "folder");
        else {
            if (mime_icon_name(path, icon, sizeof icon))
                image = load_theme_icon(pixels, "mimetypes", icon);
            if (!image)
                image = load_theme_icon(pixels, "mimetypes", "text-x-generic");
        }
        if (image) {
            hold(image);
            memcpy(info, &image, sizeof image);
        }
        found = image != NULL;
    }
    free(path);
    return found;
}

/* Gives the first icon group of a Windows executable, as a large and a small icon. */
unsigned ExtractIconExW(const uint16_t *wide_path, int index, GpImage *large, GpImage *small,
                        unsigned count)
{
    char *path = path_from_wide(wide_path), ico[] = "/tmp/shell32-icon-XXXXXX";
    char *argv[] = {"wrestool", "-x", "-t", "14", path, NULL};
    posix_spawn_file_actions_t actions;
    struct stat st;
    GpImage image = NULL;
    pid_t pid;
    int status, fd = mkstemp(ico);

    posix_spawn_file_actions_init(&actions);
    posix_spawn_file_actions_adddup2(&actions, fd, STDOUT_FILENO);
    posix_spawn_file_actions_addopen(&actions, STDERR_FILENO, "/dev/null", O_WRONLY, 0);
    if (posix_spawnp(&pid, "wrestool", &actions, NULL, argv, environ) == 0)
        waitpid(pid, &status, 0);
    posix_spawn_file_actions_destroy(&actions);
    close(fd);
    if (stat(ico, &st) == 0 && st.st_size > 0)
        image = load_image(ico);
    unlink(ico);
    free(path);
    if (!image)
        return 0;
    if (large && GdipGetImageThumbnail(image, 32, 32, large, NULL, NULL) == 0)
        hold(*large);
    if (small && GdipGetImageThumbnail(image, 16, 16, small, NULL, NULL) == 0)
        hold(*small);
    GdipDisposeImage(image);
    return 1;
}

/* Disposes an icon that this library handed out; any other handle is left alone. */
int DestroyIcon(GpImage icon)
{
    int found = 0;
    pthread_mutex_lock(&held_lock);
    for (size_t i = 0; i < held_count && !found; i++)
        if (held[i] == icon) {
            held[i] = held[--held_count];
            found = 1;
        }
    pthread_mutex_unlock(&held_lock);
    if (found)
        GdipDisposeImage(icon);
    return found;
}
