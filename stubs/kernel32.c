/* Stand-in for Windows' kernel32, which Linux does not have: only the two INI calls that
   Support declares (GetPrivateProfileStringA, WritePrivateProfileStringA), built with gcc into
   libkernel32.so beside XPort.exe. Windows' INI rules as the program uses them: section and key
   matched ignoring case, values trimmed, "\" in the file name read as "/". */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static char *unix_path(const char *name)
{
    char *p = strdup(name);
    for (char *c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *read_all(const char *name, long *len)
{
    char *path = unix_path(name);
    FILE *f = fopen(path, "rb");
    free(path);
    *len = 0;
    if (!f) return NULL;
    fseek(f, 0, SEEK_END);
    *len = ftell(f);
    fseek(f, 0, SEEK_SET);
    char *data = malloc(*len + 1);
    *len = (long)fread(data, 1, *len, f);
    data[*len] = 0;
    fclose(f);
    return data;
}

/* [start, end) of the line's text without its line break, trimmed */
static void trim(const char **start, const char **end)
{
    while (*start < *end && isspace((unsigned char)**start)) (*start)++;
    while (*end > *start && isspace((unsigned char)(*end)[-1])) (*end)--;
}

static int same(const char *start, const char *end, const char *name)
{
    size_t n = strlen(name);
    return (size_t)(end - start) == n && strncasecmp(start, name, n) == 0;
}

/* Walks the file line by line. For the section it sets the offset just past its last non-blank
   line (*section_end, -1 when missing); for the key, the offsets of its whole line and of its
   trimmed value (-1 when missing). */
static void find(const char *data, long len, const char *section, const char *key,
                 long *section_end, long *line_start, long *line_end, long *value_start, long *value_end)
{
    int inside = 0;
    *section_end = *line_start = -1;
    for (long pos = 0; pos < len;) {
        const char *eol = memchr(data + pos, '\n', len - pos);
        long next = eol ? eol - data + 1 : len;
        const char *s = data + pos, *e = data + next;
        trim(&s, &e);
        if (s < e && *s == '[') {
            const char *close = memchr(s, ']', e - s);
            const char *ns = s + 1, *ne = close ? close : e;
            trim(&ns, &ne);
            inside = same(ns, ne, section);
            if (inside) *section_end = next;
        } else if (inside && s < e) {
            *section_end = next;
            const char *eq = memchr(s, '=', e - s);
            const char *ks = s, *ke = eq ? eq : e;
            trim(&ks, &ke);
            if (eq && *line_start < 0 && same(ks, ke, key)) {
                const char *vs = eq + 1, *ve = e;
                trim(&vs, &ve);
                *line_start = pos;
                *line_end = next;
                *value_start = vs - data;
                *value_end = ve - data;
            }
        }
        pos = next;
    }
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    long len, section_end, line_start, line_end, value_start, value_end;
    char *data = read_all(file, &len);
    const char *value = def ? def : "";
    long count = strlen(value);
    if (data) {
        find(data, len, section, key, &section_end, &line_start, &line_end, &value_start, &value_end);
        if (line_start >= 0) {
            value = data + value_start;
            count = value_end - value_start;
        }
    }
    if (size <= 0) count = 0;
    else if (count > size - 1) count = size - 1;
    if (size > 0) {
        memcpy(buffer, value, count);
        buffer[count] = 0;
    }
    free(data);
    return (int)count;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file)
{
    long len, section_end, line_start, line_end, value_start, value_end;
    char *data = read_all(file, &len);
    const char *nl = data && strstr(data, "\r\n") ? "\r\n" : (data && len ? "\n" : "\r\n");
    const char *head = data ? data : "";
    find(head, len, section, key, &section_end, &line_start, &line_end, &value_start, &value_end);

    char *path = unix_path(file);
    FILE *f = fopen(path, "wb");
    free(path);
    if (!f) {
        free(data);
        return 0;
    }
    if (line_start >= 0) {
        /* the key's line is written anew */
        fwrite(head, 1, line_start, f);
        fprintf(f, "%s=%s%s", key, value, nl);
        fwrite(head + line_end, 1, len - line_end, f);
    } else if (section_end >= 0) {
        /* the key goes after the last line of its section */
        fwrite(head, 1, section_end, f);
        if (section_end > 0 && head[section_end - 1] != '\n') fputs(nl, f);
        fprintf(f, "%s=%s%s", key, value, nl);
        fwrite(head + section_end, 1, len - section_end, f);
    } else {
        fwrite(head, 1, len, f);
        if (len > 0 && head[len - 1] != '\n') fputs(nl, f);
        fprintf(f, "[%s]%s%s=%s%s", section, nl, key, value, nl);
    }
    int ok = fclose(f) == 0;
    free(data);
    return ok;
}
