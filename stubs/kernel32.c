/* Stand-in for the two INI calls of Windows' kernel32 that MainForm makes, built as
 * libkernel32.so for Mono: GetPrivateProfileStringA and WritePrivateProfileStringA, reading and
 * writing real INI files ([section] lines, key=value lines). A '\' in the path is read as '/'. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define LINE 1024

static void unix_path(const char *in, char *out, size_t size)
{
    size_t i;
    for (i = 0; in[i] && i + 1 < size; i++)
        out[i] = in[i] == '\\' ? '/' : in[i];
    out[i] = 0;
}

static void trim(char *s)
{
    size_t n = strlen(s);
    while (n && (s[n - 1] == '\n' || s[n - 1] == '\r' || s[n - 1] == ' '))
        s[--n] = 0;
}

/* 1 when line is "[section]" */
static int is_section(const char *line, const char *section)
{
    size_t n = strlen(section);
    return line[0] == '[' && strncasecmp(line + 1, section, n) == 0 && line[n + 1] == ']';
}

/* the value when line is "key=value", else NULL */
static const char *value_of(const char *line, const char *key)
{
    size_t n = strlen(key);
    return strncasecmp(line, key, n) == 0 && line[n] == '=' ? line + n + 1 : NULL;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                                      char *out, unsigned int size, const char *file)
{
    char path[LINE], line[LINE];
    const char *found = def ? def : "";
    int in_section = 0;
    FILE *f;
    unix_path(file, path, sizeof path);
    if (size == 0)
        return 0;
    f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f)) {
        trim(line);
        if (line[0] == '[')
            in_section = is_section(line, section);
        else if (in_section && value_of(line, key)) {
            found = value_of(line, key);
            break;
        }
    }
    strncpy(out, found, size - 1);
    out[size - 1] = 0;
    if (f)
        fclose(f);
    return (unsigned int)strlen(out);
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    char path[LINE], line[LINE];
    char *text = NULL;
    size_t len = 0;
    int in_section = 0, done = 0;
    FILE *f, *mem = open_memstream(&text, &len);
    unix_path(file, path, sizeof path);
    f = fopen(path, "r");
    while (f && fgets(line, sizeof line, f)) {
        trim(line);
        if (line[0] == '[') {
            if (in_section && !done) {
                fprintf(mem, "%s=%s\n", key, value);
                done = 1;
            }
            in_section = is_section(line, section);
        } else if (in_section && !done && value_of(line, key)) {
            fprintf(mem, "%s=%s\n", key, value);
            done = 1;
            continue;
        }
        fprintf(mem, "%s\n", line);
    }
    if (f)
        fclose(f);
    if (!done) {
        if (!in_section)
            fprintf(mem, "[%s]\n", section);
        fprintf(mem, "%s=%s\n", key, value);
    }
    fclose(mem);
    f = fopen(path, "w");
    if (f) {
        fputs(text, f);
        fclose(f);
    }
    free(text);
    return f != NULL;
}
