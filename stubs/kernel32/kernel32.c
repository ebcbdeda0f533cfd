/*
 * Stand-in for the two Windows kernel32.dll profile functions that Module1 declares,
 * GetPrivateProfileStringA and WritePrivateProfileStringA, for Mono on Linux, where kernel32.dll
 * has no such entry points. Mapped from src/App.config with a dllmap. Windows INI semantics for
 * the forms Module1 calls: a section and a key, matched without regard to case; a backslash in a
 * path is read as a slash.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* Opens the file named as Windows names it, with its backslashes read as slashes. */
static FILE *open_file(const char *name, const char *mode)
{
    char path[4096];
    size_t i;
    for (i = 0; name[i] && i < sizeof path - 1; i++)
        path[i] = name[i] == '\\' ? '/' : name[i];
    path[i] = '\0';
    return fopen(path, mode);
}

/* The file's whole text, or an empty string when it cannot be read. */
static char *read_all(const char *name)
{
    size_t n = 0;
    char *text;
    FILE *f = open_file(name, "rb");

    if (f) {
        fseek(f, 0, SEEK_END);
        n = (size_t)ftell(f);
        fseek(f, 0, SEEK_SET);
    }
    text = malloc(n + 1);
    if (f) {
        n = fread(text, 1, n, f);
        fclose(f);
    }
    text[n] = '\0';
    return text;
}

/* The length of a line's text, without its line end. */
static size_t line_length(const char *line)
{
    return strcspn(line, "\r\n");
}

static const char *next_line(const char *line)
{
    line += line_length(line);
    if (*line == '\r') line++;
    if (*line == '\n') line++;
    return line;
}

/* Whether the line is the header of the section, as "[name]". */
static int is_section(const char *line, const char *section)
{
    size_t len = strlen(section);
    while (*line == ' ' || *line == '\t') line++;
    return line[0] == '[' && strncasecmp(line + 1, section, len) == 0 && line[len + 1] == ']';
}

/* Where the key's value starts when the line is "key=value", else NULL. */
static const char *key_value(const char *line, const char *key)
{
    size_t len = strlen(key);
    while (*line == ' ' || *line == '\t') line++;
    if (strncasecmp(line, key, len) != 0) return NULL;
    line += len;
    while (*line == ' ' || *line == '\t') line++;
    if (*line != '=') return NULL;
    line++;
    while (*line == ' ' || *line == '\t') line++;
    return line;
}

/*
 * Finds the key's line inside the section. Returns the start of that line, or NULL; *end is set to
 * where the key's line ends, or, when the key is missing, to where a new line of the section goes
 * (the end of the file when the section is missing, and *found_section is then 0).
 */
static const char *find_key(const char *text, const char *section, const char *key,
                            const char **end, int *found_section)
{
    const char *line = text, *in_section = NULL;
    *found_section = 0;
    *end = text + strlen(text);
    for (; *line; line = next_line(line)) {
        const char *p = line;
        while (*p == ' ' || *p == '\t') p++;
        if (*p == '[') {
            if (in_section) return NULL;
            if (is_section(line, section)) {
                in_section = line;
                *found_section = 1;
                *end = next_line(line);
            }
        } else if (in_section) {
            if (line_length(line) > 0) *end = next_line(line);
            if (key_value(line, key)) {
                *end = next_line(line);
                return line;
            }
        }
    }
    return NULL;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *returned, int size, const char *file)
{
    char *text = read_all(file);
    const char *end, *value = def ? def : "";
    size_t n;
    int found_section;
    const char *line = find_key(text, section, key, &end, &found_section);

    if (size <= 0) {
        free(text);
        return 0;
    }
    if (line) value = key_value(line, key);
    n = line ? line_length(value) : strlen(value);
    while (n > 0 && isspace((unsigned char)value[n - 1])) n--;
    if (n > (size_t)size - 1) n = (size_t)size - 1;
    memcpy(returned, value, n);
    returned[n] = '\0';
    free(text);
    return (int)n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char *text = read_all(file);
    const char *end, *line;
    int found_section, ok;
    FILE *f;

    line = find_key(text, section, key, &end, &found_section);
    f = open_file(file, "wb");
    if (!f) {
        free(text);
        return 0;
    }
    /* Everything before the key's line, or before where the new line goes. */
    fwrite(text, 1, (size_t)((line ? line : end) - text), f);
    if (!line && end > text && end[-1] != '\n') fputc('\n', f);
    if (!found_section) fprintf(f, "[%s]\n", section);
    fprintf(f, "%s=%s\n", key, value ? value : "");
    fputs(end, f);
    ok = fclose(f) == 0;
    free(text);
    return ok;
}
