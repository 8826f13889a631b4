/* Stand-in for KERNEL32.DLL's GetPrivateProfileStringA and WritePrivateProfileStringA, which
 * rentanor.IniFile declares: it reads and writes Windows-style ini files ([section], key=value;
 * section and key matched without regard to case). App.config maps KERNEL32.DLL to it. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

/* The file name with "\" taken as "/". */
static void unix_path(const char *name, char *path, size_t size)
{
    size_t i;
    for (i = 0; name[i] && i < size - 1; i++)
        path[i] = name[i] == '\\' ? '/' : name[i];
    path[i] = 0;
}

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = 0;
    return s;
}

/* For a "[section]" line, whether it names app; -1 for any other line. */
static int is_section(const char *line, const char *app)
{
    char copy[1024], *s, *end;
    snprintf(copy, sizeof copy, "%s", line);
    s = trim(copy);
    if (*s != '[' || !(end = strchr(s, ']')))
        return -1;
    *end = 0;
    return strcasecmp(trim(s + 1), app) == 0;
}

/* For a "key=value" line of that key, the value (in a static copy); NULL otherwise. */
static char *key_value(const char *line, const char *key)
{
    static char copy[1024];
    char *eq;
    snprintf(copy, sizeof copy, "%s", line);
    if (!(eq = strchr(copy, '=')))
        return NULL;
    *eq = 0;
    return strcasecmp(trim(copy), key) == 0 ? trim(eq + 1) : NULL;
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char path[4096], line[1024], *value = NULL;
    int in_app = 0, sec;
    FILE *f;

    unix_path(file, path, sizeof path);
    f = fopen(path, "r");
    while (f && !value && fgets(line, sizeof line, f)) {
        if ((sec = is_section(line, app)) >= 0)
            in_app = sec;
        else if (in_app)
            value = key_value(line, key);
    }
    if (f)
        fclose(f);
    snprintf(ret, size, "%s", value ? value : def ? def : "");
    return (int)strlen(ret);
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value,
                               const char *file)
{
    char path[4096], line[1024], *text = NULL;
    size_t len = 0;
    int in_app = 0, done = 0, sec;
    FILE *in, *out;

    unix_path(file, path, sizeof path);
    out = open_memstream(&text, &len);
    in = fopen(path, "r");
    while (in && fgets(line, sizeof line, in)) {
        if ((sec = is_section(line, app)) >= 0) {
            in_app = sec;
            fputs(line, out);
            /* The new line goes first in the section; the old one is dropped below. */
            if (in_app && !done) {
                fprintf(out, "%s=%s\r\n", key, value);
                done = 1;
            }
        } else if (!in_app || !key_value(line, key)) {
            fputs(line, out);
        }
    }
    if (in)
        fclose(in);
    fflush(out);
    if (!done)
        fprintf(out, "%s[%s]\r\n%s=%s\r\n", len && text[len - 1] != '\n' ? "\r\n" : "", app,
                key, value);
    fclose(out);
    out = fopen(path, "w");
    if (out) {
        fwrite(text, 1, len, out);
        fclose(out);
    }
    free(text);
    return out != NULL;
}
