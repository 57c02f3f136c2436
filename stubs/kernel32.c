/* Stand-in for the Windows DLL kernel32, with only the entries the updater calls:
   WritePrivateProfileStringA (Set_INI_Val, through which Log2Ini writes NA_Log.ini) and
   GetDriveTypeA (DetermineDriveType). Built into libkernel32.so, which Mono loads for "kernel32". */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>

/* The updater joins paths with '\', which Windows takes as a path separator. */
static char *unix_path(const char *path)
{
    char *copy = strdup(path), *p;
    for (p = copy; *p; p++)
        if (*p == '\\') *p = '/';
    return copy;
}

/* Writes key=value under [section], creating the file and the section when they are missing and
   replacing the key's line when the key is there. Returns nonzero on success, 0 on failure. */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value, const char *file_name)
{
    char *path = unix_path(file_name), *text, *line, *next, *s, *end;
    char *cut = NULL, *resume = NULL;
    size_t section_len = strlen(section), key_len = strlen(key);
    long len = 0;
    int in_section = 0, ok;
    FILE *f = fopen(path, "rb");

    if (f) {
        fseek(f, 0, SEEK_END);
        len = ftell(f);
        rewind(f);
    }
    text = malloc(len + 1);
    if (f) {
        len = (long)fread(text, 1, len, f);
        fclose(f);
    }
    text[len] = '\0';

    for (line = text; *line; line = next) {
        next = strchr(line, '\n');
        next = next ? next + 1 : line + strlen(line);
        for (s = line; *s == ' ' || *s == '\t'; s++) ;
        if (*s == '[') {
            if (in_section) break;
            in_section = strncasecmp(s + 1, section, section_len) == 0 && s[1 + section_len] == ']';
            if (in_section) cut = resume = next;
        } else if (in_section && *s && *s != '\r' && *s != '\n') {
            cut = resume = next;
            if (strncasecmp(s, key, key_len) != 0) continue;
            for (end = s + key_len; *end == ' ' || *end == '\t'; end++) ;
            if (*end == '=') {
                cut = line;
                break;
            }
        }
    }

    f = fopen(path, "wb");
    free(path);
    if (!f) {
        free(text);
        return 0;
    }
    if (cut) {
        fwrite(text, 1, cut - text, f);
        if (cut > text && cut[-1] != '\n') fputs("\r\n", f);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(resume, f);
    } else {
        fputs(text, f);
        if (len > 0 && text[len - 1] != '\n') fputs("\r\n", f);
        fprintf(f, "[%s]\r\n%s=%s\r\n", section, key, value);
    }
    ok = fclose(f) == 0;
    free(text);
    return ok;
}

/* There are no drive letters here: an existing folder counts as a fixed drive (3), anything
   else as a root that does not exist (1). */
int GetDriveTypeA(const char *root)
{
    struct stat st;
    char *path = unix_path(root);
    int is_dir = stat(path, &st) == 0 && S_ISDIR(st.st_mode);
    free(path);
    return is_dir ? 3 : 1;
}
