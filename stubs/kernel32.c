/* A replacement for the two kernel32 calls jalvedor declares (Windows DLLs are not to be had
 * here): GetPrivateProfileStringA and WritePrivateProfileStringA on plain INI files
 * ([section], key=value). A '\' in a file name is a path separator. Built into libkernel32.so. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static void unix_path(const char *in, char *out, size_t size)
{
    size_t i;
    for (i = 0; in[i] && i + 1 < size; i++)
        out[i] = in[i] == '\\' ? '/' : in[i];
    out[i] = 0;
}

static char *trim(char *s)
{
    char *end = s + strlen(s);
    while (*s && isspace((unsigned char)*s)) s++;
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

/* Mono passes a Declare's String arguments by reference and afterwards decodes as many bytes of
 * each as it had characters back into it; an argument with multi-byte characters would be cut
 * mid-character. The arguments that are only read are blanked after use, which keeps that valid. */
static void blank(const char *s)
{
    if (s) memset((char *)s, ' ', strlen(s));
}

/* Reads the file whole; NULL when it is missing. */
static char *read_all(const char *path)
{
    FILE *f = fopen(path, "rb");
    long n;
    char *text;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    text = malloc(n + 1);
    n = (long)fread(text, 1, n, f);
    text[n] = 0;
    fclose(f);
    return text;
}

/* Ends the line that starts at line, and gives the start of the next. */
static char *cut_line(char *line)
{
    char *next = line + strcspn(line, "\r\n");
    if (*next == '\r') *next++ = 0;
    if (*next == '\n') *next++ = 0;
    return next;
}

/* Is this line "[section]"? */
static int is_section(char *line, const char *section)
{
    char *s = trim(line);
    size_t n = strlen(s);
    if (n < 2 || s[0] != '[' || s[n - 1] != ']') return 0;
    s[n - 1] = 0;
    return strcasecmp(trim(s + 1), section) == 0 ? 1 : -1;
}

/* Is this line "key=..."? Gives the value through *value. */
static int is_key(char *line, const char *key, char **value)
{
    char *eq = strchr(line, '=');
    if (!eq) return 0;
    *eq = 0;
    if (strcasecmp(trim(line), key) != 0) return 0;
    *value = trim(eq + 1);
    return 1;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buf, int size, const char *file)
{
    char path[4096], *text, *end, *line, *next, *value = NULL;
    int in_section = 0, n;
    const char *found = def ? def : "";
    unix_path(file, path, sizeof path);
    text = read_all(path);
    end = text ? text + strlen(text) : NULL;
    for (line = text; line < end; line = next) {
        next = cut_line(line);
        int s = is_section(line, section);
        if (s) in_section = s > 0;
        else if (in_section && is_key(line, key, &value)) { found = value; break; }
    }
    if (size <= 0) { free(text); return 0; }
    n = (int)strlen(found);
    if (n > size - 1) n = size - 1;
    memcpy(buf, found, n);
    buf[n] = 0;
    free(text);
    blank(section), blank(key), blank(def), blank(file);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char path[4096], *text, *end, *line, *next, *copy, *v;
    int in_section = 0, done = 0;
    FILE *f;
    unix_path(file, path, sizeof path);
    text = read_all(path);
    end = text ? text + strlen(text) : NULL;
    f = fopen(path, "wb");
    if (!f) { free(text); return 0; }
    for (line = text; line < end; line = next) {
        next = cut_line(line);
        copy = strdup(line);
        int s = is_section(copy, section);
        strcpy(copy, line);
        if (s && in_section && !done) { fprintf(f, "%s=%s\r\n", key, value); done = 1; }
        if (s) in_section = s > 0;
        if (!s && in_section && !done && is_key(copy, key, &v)) { fprintf(f, "%s=%s\r\n", key, value); done = 1; }
        else fprintf(f, "%s\r\n", line);
        free(copy);
    }
    if (!done && in_section) fprintf(f, "%s=%s\r\n", key, value);
    else if (!done) fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    fclose(f);
    free(text);
    blank(section), blank(key), blank(value), blank(file);
    return 1;
}
