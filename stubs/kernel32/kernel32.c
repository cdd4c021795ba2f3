/*
 * Stand-in for the two profile calls of Windows' kernel32.dll that modUtil declares
 * (GetPrivateProfileString and WritePrivateProfileString), built as libkernel32.so so that
 * Mono finds it for Lib "kernel32". Strings arrive as UTF-8; a "\" in a path is a separator.
 * Section and key names are compared without case; values are read and written as they are.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define LINE_MAX_LEN 20000

static void unix_path(const char *in, char *out, size_t size)
{
    size_t i;
    for (i = 0; in[i] && i < size - 1; i++)
        out[i] = in[i] == '\\' ? '/' : in[i];
    out[i] = '\0';
}

/* Trims blanks and the line end in place and returns the start of what is left. */
static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s))
        s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1]))
        *--end = '\0';
    return s;
}

/* Gives the section name of a "[name]" line, or NULL for any other line. */
static char *section_of(char *line)
{
    char *s = trim(line), *close;
    if (*s != '[' || (close = strchr(s, ']')) == NULL)
        return NULL;
    *close = '\0';
    return trim(s + 1);
}

/* Splits "key=value": gives the trimmed key and points *value at the trimmed value. */
static char *key_of(char *line, char **value)
{
    char *eq = strchr(line, '=');
    if (eq == NULL)
        return NULL;
    *eq = '\0';
    *value = trim(eq + 1);
    return trim(line);
}

static int copy_out(const char *value, char *buf, int size)
{
    int n = (int)strlen(value);
    if (size <= 0)
        return 0;
    if (n > size - 1)
        n = size - 1;
    memcpy(buf, value, n);
    buf[n] = '\0';
    return n;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buf, int size, const char *file)
{
    char path[4096], line[LINE_MAX_LEN], *name, *value;
    int in_section = 0, n;
    FILE *f;

    /* Without a file (a HighSpeed page has no ini) every read gives the default. */
    if (file == NULL)
        return copy_out(def != NULL ? def : "", buf, size);
    unix_path(file, path, sizeof path);
    f = fopen(path, "r");
    if (f != NULL && section != NULL && key != NULL) {
        while (fgets(line, sizeof line, f) != NULL) {
            char copy[LINE_MAX_LEN];
            strcpy(copy, line);
            if ((name = section_of(copy)) != NULL) {
                in_section = strcasecmp(name, section) == 0;
                continue;
            }
            if (in_section && (name = key_of(line, &value)) != NULL && strcasecmp(name, key) == 0) {
                n = copy_out(value, buf, size);
                fclose(f);
                return n;
            }
        }
    }
    if (f != NULL)
        fclose(f);
    return copy_out(def != NULL ? def : "", buf, size);
}

int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file)
{
    char path[4096], line[LINE_MAX_LEN], copy[LINE_MAX_LEN], *name, *val;
    char *text = NULL, *out;
    size_t len = 0, cap = 0, add;
    long insert_at = -1, replace_from = -1, replace_to = -1;
    int in_section = 0, found_section = 0, blank;
    FILE *f;

    if (section == NULL || key == NULL || value == NULL || file == NULL)
        return 0;
    unix_path(file, path, sizeof path);

    /* Reads the whole file, noting where the key's line is, or where the section ends. */
    f = fopen(path, "r");
    if (f != NULL) {
        while (fgets(line, sizeof line, f) != NULL) {
            add = strlen(line);
            if (len + add + 1 > cap) {
                cap = (len + add + 1) * 2;
                text = realloc(text, cap);
            }
            strcpy(copy, line);
            blank = *trim(copy) == '\0';
            strcpy(copy, line);
            if ((name = section_of(copy)) != NULL) {
                in_section = strcasecmp(name, section) == 0;
                found_section |= in_section;
            } else if (in_section && replace_from < 0) {
                strcpy(copy, line);
                if ((name = key_of(copy, &val)) != NULL && strcasecmp(name, key) == 0) {
                    replace_from = (long)len;
                    replace_to = (long)(len + add);
                }
            }
            memcpy(text + len, line, add);
            len += add;
            /* A new key goes after the section's last line that is not blank. */
            if (in_section && !blank)
                insert_at = (long)len;
        }
        fclose(f);
    }
    if (text != NULL && len > 0 && text[len - 1] != '\n') {
        if (len + 2 > cap)
            text = realloc(text, cap = len + 2);
        text[len++] = '\n';
        if (insert_at == (long)len - 1)
            insert_at = (long)len;
    }

    f = fopen(path, "w");
    if (f == NULL) {
        free(text);
        return 0;
    }
    out = text != NULL ? text : "";
    if (replace_from >= 0) {
        fwrite(out, 1, replace_from, f);
        fprintf(f, "%s=%s\n", key, value);
        fwrite(out + replace_to, 1, len - replace_to, f);
    } else if (found_section) {
        fwrite(out, 1, insert_at, f);
        fprintf(f, "%s=%s\n", key, value);
        fwrite(out + insert_at, 1, len - insert_at, f);
    } else {
        fwrite(out, 1, len, f);
        fprintf(f, "[%s]\n%s=%s\n", section, key, value);
    }
    fclose(f);
    free(text);
    return 1;
}
