/* Stand-in for kernel32.dll's WritePrivateProfileString, a Windows DLL that Mono lacks.
 * 005_mint's APIIniFile reaches it through the dllmap in mint.exe.config. It sets a key in a
 * section of an INI file, adding the section or the key where missing and keeping the rest. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static int is_section(const char *line, const char *section)
{
    size_t n = strlen(section);
    return line[0] == '[' && strncasecmp(line + 1, section, n) == 0 && line[n + 1] == ']';
}

static int is_key(const char *line, const char *key)
{
    size_t n = strlen(key);
    return strncasecmp(line, key, n) == 0 && (line[n] == '=' || line[n] == ' ');
}

int WritePrivateProfileString(const char *section, const char *key, const char *value, const char *file)
{
    char *text = NULL, *out, *line, *next;
    long size = 0;
    int in_section = 0, done = 0;
    FILE *f = fopen(file, "rb");
    if (f) {
        fseek(f, 0, SEEK_END);
        size = ftell(f);
        rewind(f);
    }
    text = calloc(size + 1, 1);
    out = calloc(size + strlen(section) + strlen(key) + strlen(value) + 16, 1);
    if (f) {
        size = (long)fread(text, 1, size, f);
        fclose(f);
    }
    for (line = text; !done && *line; line = next) {
        next = line + strcspn(line, "\n");
        if (*next) next++;
        if (in_section && (line[0] == '[' || is_key(line, key))) {
            /* The key goes in place of its old line, or at the end of its section. */
            sprintf(out + strlen(out), "%s=%s\n", key, value);
            done = 1;
            if (line[0] != '[') line = next;
            strcat(out, line);
            break;
        }
        if (is_section(line, section)) in_section = 1;
        strncat(out, line, next - line);
        if (in_section && *next == '\0' && next[-1] != '\n') strcat(out, "\n");
    }
    if (!done) {
        if (!in_section) {
            if (*out && out[strlen(out) - 1] != '\n') strcat(out, "\n");
            sprintf(out + strlen(out), "[%s]\n", section);
        }
        sprintf(out + strlen(out), "%s=%s\n", key, value);
    }
    f = fopen(file, "wb");
    if (f) {
        fputs(out, f);
        fclose(f);
    }
    free(text);
    free(out);
    return f != NULL;
}
