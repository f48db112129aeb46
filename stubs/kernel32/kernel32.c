/* Stand-in for the two INI functions of Windows' kernel32.dll that nfo4MPv2 imports, which don't
 * exist here. Mono maps kernel32.dll to this library through the dllmap in nfo4MPv2.exe.config.
 * Windows' semantics: sections and keys match without regard to case, blanks around keys and
 * values are dropped, a missing key reads as the default, and a write updates the key in place or
 * adds it to the end of its section, adding the section to the end of the file if need be. The
 * file keeps Windows' format: CRLF line ends and a blank line before each new section. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char **line; int count; } Lines;

static void load(const char *file, Lines *ls)
{
    ls->line = NULL; ls->count = 0;
    FILE *f = fopen(file, "rb");
    if (!f) return;
    char buf[65536];
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        ls->line = realloc(ls->line, (ls->count + 1) * sizeof(char *));
        ls->line[ls->count++] = strdup(buf);
    }
    fclose(f);
}

static void release(Lines *ls)
{
    for (int i = 0; i < ls->count; i++) free(ls->line[i]);
    free(ls->line);
}

/* Copies s without its leading and trailing blanks into out (size n). */
static void trim(const char *s, size_t len, char *out, size_t n)
{
    while (len && isspace((unsigned char)*s)) { s++; len--; }
    while (len && isspace((unsigned char)s[len - 1])) len--;
    if (len >= n) len = n - 1;
    memcpy(out, s, len);
    out[len] = 0;
}

/* 1 when line is "[section]" for this section name. */
static int is_section(const char *line, const char *section)
{
    char name[4096];
    const char *open = strchr(line, '['), *close = strrchr(line, ']');
    for (const char *p = line; p < open; p++) if (!isspace((unsigned char)*p)) return 0;
    if (!open || !close || close < open) return 0;
    trim(open + 1, close - open - 1, name, sizeof name);
    return section ? strcasecmp(name, section) == 0 : 1;
}

/* Index of the key's line within the section that starts at line first, or -1; end gets the
 * index after the section's last non-blank line. */
static int find_key(Lines *ls, int first, const char *key, int *end)
{
    char name[4096];
    *end = first + 1;
    for (int i = first + 1; i < ls->count && !is_section(ls->line[i], NULL); i++) {
        const char *eq = strchr(ls->line[i], '=');
        char tmp[4096];
        trim(ls->line[i], strlen(ls->line[i]), tmp, sizeof tmp);
        if (tmp[0]) *end = i + 1;
        if (!eq) continue;
        trim(ls->line[i], eq - ls->line[i], name, sizeof name);
        if (strcasecmp(name, key) == 0) return i;
    }
    return -1;
}

static int find_section(Lines *ls, const char *section)
{
    for (int i = 0; i < ls->count; i++) if (is_section(ls->line[i], section)) return i;
    return -1;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *ret, int size, const char *file)
{
    char value[65536];
    Lines ls;
    int end, s, k = -1;
    if (!ret || size <= 0) return 0;
    trim(def ? def : "", def ? strlen(def) : 0, value, sizeof value);
    load(file, &ls);
    s = section && key ? find_section(&ls, section) : -1;
    if (s >= 0) k = find_key(&ls, s, key, &end);
    if (k >= 0) {
        const char *eq = strchr(ls.line[k], '=') + 1;
        trim(eq, strlen(eq), value, sizeof value);
    }
    release(&ls);
    strncpy(ret, value, size - 1);
    ret[size - 1] = 0;
    return (int)strlen(ret);
}

int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file)
{
    Lines ls;
    int end, s, k;
    char entry[70000];
    FILE *f;
    if (!section || !key) return 0;
    load(file, &ls);
    snprintf(entry, sizeof entry, "%s=%s", key, value ? value : "");
    s = find_section(&ls, section);
    if (s < 0) {
        char head[4096];
        snprintf(head, sizeof head, "[%s]", section);
        ls.line = realloc(ls.line, (ls.count + 3) * sizeof(char *));
        if (ls.count > 0) ls.line[ls.count++] = strdup("");
        ls.line[ls.count++] = strdup(head);
        s = ls.count - 1;
    }
    k = find_key(&ls, s, key, &end);
    if (k >= 0) {
        /* The key keeps the spelling it has in the file. */
        char name[4096];
        const char *eq = strchr(ls.line[k], '=');
        trim(ls.line[k], eq - ls.line[k], name, sizeof name);
        snprintf(entry, sizeof entry, "%s=%s", name, value ? value : "");
        free(ls.line[k]);
        ls.line[k] = strdup(entry);
    } else {
        ls.line = realloc(ls.line, (ls.count + 1) * sizeof(char *));
        memmove(ls.line + end + 1, ls.line + end, (ls.count - end) * sizeof(char *));
        ls.line[end] = strdup(entry);
        ls.count++;
    }
    f = fopen(file, "wb");
    if (f) {
        for (int i = 0; i < ls.count; i++) fprintf(f, "%s\r\n", ls.line[i]);
        fclose(f);
    }
    release(&ls);
    return f != NULL;
}
