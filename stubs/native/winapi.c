/* Stand-in for the Windows functions that the library declares and Mono lacks: Kernel32's
   profile-string functions and winmm's mciSendStringA. The build compiles it with the machine's C
   compiler; App.net.dll.config maps the DLL names to it. Paths may use backslashes (.\Scripts\App.ini)
   and are taken relative to the working folder. The MCI part keeps each device's clock; no sound
   is heard. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <time.h>

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *read_file(const char *path)
{
    FILE *f = fopen(path, "rb");
    char *data;
    long n;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    fseek(f, 0, SEEK_SET);
    data = malloc(n + 1);
    n = (long)fread(data, 1, n, f);
    data[n] = 0;
    fclose(f);
    return data;
}

/* Cuts the blanks around a piece of a line; returns its start. */
static char *trim(char *s, char *end)
{
    while (s < end && isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) end--;
    *end = 0;
    return s;
}

/* A copy of line [start, end): a section's name when it is "[name]" (*is_section set), else the
   line, whose key and value key_value splits. */
static char *line_copy(const char *start, const char *end, int *is_section)
{
    char *line = strndup(start, end - start), *s = trim(line, line + strlen(line)), *close;
    *is_section = 0;
    if (*s == '[' && (close = strchr(s, ']'))) {
        *is_section = 1;
        s = trim(s + 1, close);
    }
    memmove(line, s, strlen(s) + 1);
    return line;
}

static int key_value(char *line, char **key, char **value)
{
    char *eq = strchr(line, '=');
    if (!eq) return 0;
    *value = trim(eq + 1, eq + 1 + strlen(eq + 1));
    *key = trim(line, eq);
    return 1;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buffer, int size, const char *file)
{
    char *path = unix_path(file), *data = read_file(path), *found = NULL;
    const char *p = data, *result = def ? def : "";
    int in_section = 0, n = 0;
    while (p && *p && !found) {
        const char *end = strchr(p, '\n');
        int is_section;
        char *k, *v, *line;
        if (!end) end = p + strlen(p);
        line = line_copy(p, end, &is_section);
        if (is_section)
            in_section = strcasecmp(line, section) == 0;
        else if (in_section && key_value(line, &k, &v) && strcasecmp(k, key) == 0)
            found = strdup(v);
        free(line);
        p = *end ? end + 1 : end;
    }
    if (found) result = found;
    if (size > 0) {
        n = (int)strlen(result);
        if (n > size - 1) n = size - 1;
        memcpy(buffer, result, n);
        buffer[n] = 0;
    }
    free(found);
    free(data);
    free(path);
    return n;
}

/* Replaces the key's value, or adds the key at the end of its section, or adds the section. */
int WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file)
{
    char *path = unix_path(file), *data = read_file(path);
    const char *p = data ? data : "";
    int in_section = 0, done = 0;
    FILE *out;
    size_t size = strlen(p) + strlen(section) + strlen(key) + strlen(value) + 8;
    char *text = malloc(size), *t = text;
    *t = 0;
    while (*p) {
        const char *end = strchr(p, '\n');
        int is_section, replaced = 0;
        char *k, *v, *line;
        if (!end) end = p + strlen(p);
        line = line_copy(p, end, &is_section);
        if (is_section) {
            if (in_section && !done) t += sprintf(t, "%s=%s\n", key, value), done = 1;
            in_section = strcasecmp(line, section) == 0;
        } else if (in_section && !done && key_value(line, &k, &v) && strcasecmp(k, key) == 0) {
            t += sprintf(t, "%s=%s\n", key, value);
            done = replaced = 1;
        }
        free(line);
        if (!replaced) {
            memcpy(t, p, end - p);
            t += end - p;
            *t++ = '\n';
            *t = 0;
        }
        p = *end ? end + 1 : end;
    }
    if (!done && !in_section) t += sprintf(t, "[%s]\n", section);
    if (!done) sprintf(t, "%s=%s\n", key, value);
    out = fopen(path, "wb");
    if (out) {
        fputs(text, out);
        fclose(out);
    }
    free(text);
    free(data);
    free(path);
    return out != NULL;
}

/* MCI: one device a alias, with the length of its WAV file and a clock while it plays. */
struct device {
    char alias[128];
    long length, position;
    int playing;
    double started;
    struct device *next;
};
static struct device *devices;

static double now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000.0 + ts.tv_nsec / 1e6;
}

/* Milliseconds of sound in a WAV file: the data chunk's size over the format's byte rate. */
static long wav_length(const char *file)
{
    char *path = unix_path(file);
    FILE *f = fopen(path, "rb");
    unsigned char head[12], chunk[8], fmt[12];
    unsigned long rate = 0, size;
    long length = -1;
    free(path);
    if (!f) return -1;
    if (fread(head, 1, 12, f) == 12 && !memcmp(head, "RIFF", 4) && !memcmp(head + 8, "WAVE", 4)) {
        while (fread(chunk, 1, 8, f) == 8) {
            size = chunk[4] | chunk[5] << 8 | chunk[6] << 16 | (unsigned long)chunk[7] << 24;
            if (!memcmp(chunk, "fmt ", 4) && size >= 12 && fread(fmt, 1, 12, f) == 12) {
                rate = fmt[8] | fmt[9] << 8 | fmt[10] << 16 | (unsigned long)fmt[11] << 24;
                size -= 12;
            } else if (!memcmp(chunk, "data", 4) && rate) {
                length = (long)(size * 1000.0 / rate);
                break;
            }
            fseek(f, size + (size & 1), SEEK_CUR);
        }
    }
    fclose(f);
    return length;
}

static long position(struct device *d)
{
    if (d->playing) {
        long added = (long)(now_ms() - d->started);
        d->position += added;
        d->started += added;
        if (d->position >= d->length) d->position = d->length, d->playing = 0;
    }
    return d->position;
}

/* Reads the next word, or a "quoted" one, into word; returns where the command goes on. */
static const char *next_word(const char *s, char *word, size_t size)
{
    size_t n = 0;
    char end = ' ';
    while (isspace((unsigned char)*s)) s++;
    if (*s == '"') end = *s++;
    while (*s && (end == '"' ? *s != '"' : !isspace((unsigned char)*s)))
        if (n < size - 1) word[n++] = *s++; else s++;
    if (*s == '"') s++;
    word[n] = 0;
    return s;
}

int mciSendStringA(const char *command, char *answer, int answer_size, int callback)
{
    char verb[32], name[512], word[128], what[128];
    struct device *d, **link;
    const char *rest = next_word(command, verb, sizeof verb);
    rest = next_word(rest, name, sizeof name);
    if (answer && answer_size > 0) *answer = 0;
    if (!strcasecmp(verb, "open")) {
        long length = wav_length(name);
        rest = next_word(rest, word, sizeof word);
        next_word(rest, what, sizeof what);
        if (length < 0) return 275;              /* file not found or not a WAV file */
        if (strcasecmp(word, "alias") || !*what) return 261;
        for (d = devices; d; d = d->next)
            if (!strcasecmp(d->alias, what)) return 289;   /* alias in use */
        d = calloc(1, sizeof *d);
        strcpy(d->alias, what);
        d->length = length;
        d->next = devices;
        devices = d;
        return 0;
    }
    for (link = &devices; *link && strcasecmp((*link)->alias, name); link = &(*link)->next) ;
    if (!(d = *link)) return 263;                 /* no such device */
    rest = next_word(rest, word, sizeof word);
    next_word(rest, what, sizeof what);
    if (!strcasecmp(verb, "play") || !strcasecmp(verb, "resume")) {
        position(d);
        d->playing = d->position < d->length;
        d->started = now_ms();
    } else if (!strcasecmp(verb, "pause") || !strcasecmp(verb, "stop")) {
        position(d);
        d->playing = 0;
    } else if (!strcasecmp(verb, "seek") && !strcasecmp(word, "to")) {
        d->playing = 0;
        d->position = !strcasecmp(what, "start") ? 0 : atol(what);
        if (d->position > d->length) d->position = d->length;
    } else if (!strcasecmp(verb, "set") && !strcasecmp(word, "time")) {
        /* time format milliseconds: the only one kept */
    } else if (!strcasecmp(verb, "status") && (!strcasecmp(word, "length") || !strcasecmp(word, "position"))) {
        if (answer && answer_size > 0)
            snprintf(answer, answer_size, "%ld", !strcasecmp(word, "length") ? d->length : position(d));
    } else if (!strcasecmp(verb, "close")) {
        *link = d->next;
        free(d);
    } else {
        return 261;                               /* unrecognised command */
    }
    return 0;
}
