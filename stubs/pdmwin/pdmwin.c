/*
 * Stand-in for the Windows API that the programs call through P/Invoke (kernel32's
 * GetPrivateProfileStringA / WritePrivateProfileStringA, shell32's ShellExecuteA), built as
 * libpdmwin.so and mapped to KERNEL32.DLL and shell32.dll with Mono's <dllmap>.
 * INI files as Windows keeps them: "[section]" lines and "key=value" lines, names matched without
 * regard to case; the programs' backslash paths are turned into slashes.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\')
            *c = '/';
    return p;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s))
        s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1]))
        *--e = '\0';
    return s;
}

/* The whole file as lines; *count gets their number. */
static char **read_lines(const char *file, int *count)
{
    FILE *f = fopen(file, "rb");
    char **lines = NULL, buf[4096];
    *count = 0;
    if (!f)
        return NULL;
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = '\0';
        lines = realloc(lines, sizeof(char *) * (*count + 1));
        lines[(*count)++] = strdup(buf);
    }
    fclose(f);
    return lines;
}

/* The section that a "[name]" line opens, or NULL for any other line. */
static char *section_of(const char *line)
{
    char *copy = strdup(line), *t = trim(copy), *end, *name = NULL;
    if (*t == '[' && (end = strchr(t, ']')) != NULL) {
        *end = '\0';
        name = strdup(trim(t + 1));
    }
    free(copy);
    return name;
}

/* Does the line set this key? *value points into the line at its value. */
static int is_key(char *line, const char *key, char **value)
{
    char *eq = strchr(line, '=');
    char name[1024];
    size_t n;
    if (!eq || (n = (size_t)(eq - line)) >= sizeof name)
        return 0;
    memcpy(name, line, n);
    name[n] = '\0';
    if (strcasecmp(trim(name), key) != 0)
        return 0;
    *value = eq + 1;
    return 1;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *deflt,
                                      char *out, unsigned int size, const char *file)
{
    char *path = unix_path(file), **lines, *value = NULL, *found = NULL, *name;
    int count, i, in = 0;
    size_t n;
    if (!out || size == 0) {
        free(path);
        return 0;
    }
    lines = read_lines(path, &count);
    for (i = 0; i < count && !found; i++) {
        if ((name = section_of(lines[i])) != NULL) {
            in = strcasecmp(name, section) == 0;
            free(name);
        } else if (in && is_key(lines[i], key, &value)) {
            found = strdup(trim(value));
        }
    }
    if (!found) {
        found = strdup(deflt ? deflt : "");
        n = strlen(found);
        while (n > 0 && found[n - 1] == ' ')
            found[--n] = '\0';
    }
    n = strlen(found);
    if (n > size - 1)
        n = size - 1;
    memcpy(out, found, n);
    out[n] = '\0';
    for (i = 0; i < count; i++)
        free(lines[i]);
    free(lines);
    free(found);
    free(path);
    return (unsigned int)n;
}

unsigned int GetPrivateProfileString(const char *section, const char *key, const char *deflt,
                                     char *out, unsigned int size, const char *file)
{
    return GetPrivateProfileStringA(section, key, deflt, out, size, file);
}

/* A NULL key deletes the section, a NULL value deletes the key. */
int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char *path = unix_path(file), **lines, *old, *name;
    int count, i, in = 0, seen = 0, done = 0;
    FILE *f;
    lines = read_lines(path, &count);
    f = fopen(path, "wb");
    free(path);
    if (!f)
        return 0;
    for (i = 0; i < count; i++) {
        if ((name = section_of(lines[i])) != NULL) {
            if (in && key && value && !done) {
                fprintf(f, "%s=%s\r\n", key, value);
                done = 1;
            }
            in = strcasecmp(name, section) == 0;
            seen |= in;
            free(name);
            if (in && !key)
                continue;
        } else if (in && (!key || is_key(lines[i], key, &old))) {
            if (key && value && !done) {
                fprintf(f, "%s=%s\r\n", key, value);
                done = 1;
            }
            continue;
        }
        fprintf(f, "%s\r\n", lines[i]);
    }
    if (key && value && !done) {
        if (!seen)
            fprintf(f, "[%s]\r\n", section);
        fprintf(f, "%s=%s\r\n", key, value);
    }
    fclose(f);
    for (i = 0; i < count; i++)
        free(lines[i]);
    free(lines);
    return 1;
}

/* Opens the file with the desktop's opener; 2 (file not found) when it is missing. */
long ShellExecuteA(void *hwnd, const char *operation, const char *file, const char *params,
                   const char *dir, int show)
{
    char *path = unix_path(file);
    struct stat st;
    pid_t pid;
    (void)hwnd; (void)operation; (void)params; (void)dir; (void)show;
    if (stat(path, &st) != 0) {
        free(path);
        return 2;
    }
    pid = fork();
    if (pid == 0) {
        if (fork() == 0)
            execlp("xdg-open", "xdg-open", path, (char *)NULL);
        _exit(0);
    }
    if (pid > 0)
        waitpid(pid, NULL, 0);
    free(path);
    return pid > 0 ? 42 : 31;
}
