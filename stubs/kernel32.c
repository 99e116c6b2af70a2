/*
 * Stand-in for the Windows kernel32.dll that B100Agent declares, built into libkernel32.so
 * (stubs/kernel32.targets) so that Mono finds it beside the program. It holds only the members
 * the program calls: the INI profile functions of MDL_INI, and the pipe and process functions
 * of DOSOutputs. Handles are file descriptors for pipe ends, and PROCESS_TAG | pid for processes.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <errno.h>
#include <fcntl.h>
#include <spawn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/wait.h>
#include <unistd.h>

extern char **environ;

#define PROCESS_TAG 0x40000000

/* ---------- INI files: GetPrivateProfileStringA, WritePrivateProfileStringA ---------- */

/* The path as Windows writes it, with backslashes, turned into one this system opens. */
static char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* The whole file, or NULL when it cannot be read. */
static char *read_all(const char *path)
{
    FILE *f = fopen(path, "rb");
    char *text = NULL;
    size_t len = 0, got;
    char chunk[4096];
    if (!f) return NULL;
    text = calloc(1, 1);
    while ((got = fread(chunk, 1, sizeof chunk, f)) > 0) {
        text = realloc(text, len + got + 1);
        memcpy(text + len, chunk, got);
        len += got;
        text[len] = 0;
    }
    fclose(f);
    return text;
}

/* A section header "[name]": its name, trimmed, in place; else NULL. */
static char *section_of(char *line)
{
    char *s = trim(line), *end;
    if (*s != '[' || !(end = strchr(s, ']'))) return NULL;
    *end = 0;
    return trim(s + 1);
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    char *path = unix_path(file), *text = read_all(path), *line, *save = NULL, *name;
    const char *found = NULL;
    char value[4096];
    int in_section = 0, n;

    for (line = text ? strtok_r(text, "\r\n", &save) : NULL; line && !found;
         line = strtok_r(NULL, "\r\n", &save)) {
        char *eq;
        if ((name = section_of(line))) {
            in_section = strcasecmp(name, app) == 0;
        } else if (in_section && (eq = strchr(line, '='))) {
            *eq = 0;
            if (strcasecmp(trim(line), key) == 0) {
                char *v = trim(eq + 1);
                size_t len = strlen(v);
                if (len >= 2 && (v[0] == '"' || v[0] == '\'') && v[len - 1] == v[0]) {
                    v[len - 1] = 0;
                    v++;
                }
                found = v;
            }
        }
    }
    if (!found) {
        snprintf(value, sizeof value, "%s", def ? def : "");
        found = trim(value);
    }
    n = 0;
    if (size > 0) {
        n = (int)strlen(found);
        if (n > size - 1) n = size - 1;
        memcpy(ret, found, n);
        ret[n] = 0;
    }
    free(text);
    free(path);
    return n;
}

int WritePrivateProfileStringA(const char *app, const char *key, const char *value,
                               const char *file)
{
    char *path = unix_path(file), *text = read_all(path), *line, *next, *name;
    FILE *out;
    int in_section = 0, written = 0;

    if (!(out = fopen(path, "wb"))) {
        free(text);
        free(path);
        return 0;
    }
    for (line = text; line && *line; line = next) {
        char copy[4096], *eq;
        size_t len = strcspn(line, "\r\n");
        next = line + len;
        next += strspn(next, "\r\n");
        snprintf(copy, sizeof copy, "%.*s", (int)len, line);
        if ((name = section_of(copy))) {
            if (in_section && !written) {
                fprintf(out, "%s=%s\r\n", key, value);
                written = 1;
            }
            in_section = strcasecmp(name, app) == 0;
        } else if (in_section && !written && (eq = strchr(copy, '='))) {
            *eq = 0;
            if (strcasecmp(trim(copy), key) == 0) {
                fprintf(out, "%s=%s\r\n", key, value);
                written = 1;
                continue;
            }
        }
        fprintf(out, "%.*s\r\n", (int)len, line);
    }
    if (!written) {
        if (!in_section) fprintf(out, "[%s]\r\n", app);
        fprintf(out, "%s=%s\r\n", key, value);
    }
    fclose(out);
    free(text);
    free(path);
    return 1;
}

/* ---------- Pipes and processes: CreatePipe, CreateProcessA, ReadFile, CloseHandle ---------- */

typedef struct {
    int nLength, lpSecurityDescriptor, bInheritHandle;
} SECURITY_ATTRIBUTES;

typedef struct {
    int cb, lpReserved, lpDesktop, lpTitle, dwX, dwY, dwXSize, dwYSize;
    int dwXCountChars, dwYCountChars, dwFillAttribute, dwFlags;
    short wShowWindow, cbReserved2;
    int lpReserved2, hStdInput, hStdOutput, hStdError;
} STARTUPINFO;

typedef struct {
    int hProcess, hThread, dwProcessId, dwThreadID;
} PROCESS_INFORMATION;

#define STARTF_USESTDHANDLES 0x100

/* The pipe ends made here: the only descriptors CloseHandle closes. */
static unsigned char our_pipe[65536];

int CreatePipe(int *read_end, int *write_end, SECURITY_ATTRIBUTES *sa, int size)
{
    int fds[2];
    (void)sa;
    (void)size;
    if (pipe(fds) != 0) return 0;
    /* The read end stays with this program; the write end goes to the child. */
    fcntl(fds[0], F_SETFD, FD_CLOEXEC);
    if (fds[0] >= (int)sizeof our_pipe || fds[1] >= (int)sizeof our_pipe) {
        close(fds[0]);
        close(fds[1]);
        return 0;
    }
    our_pipe[fds[0]] = our_pipe[fds[1]] = 1;
    *read_end = fds[0];
    *write_end = fds[1];
    return 1;
}

/* Splits a command line into words as Windows' C runtime does: white space separates words,
   double quotes group them, and backslashes escape a double quote. */
static char **split_words(const char *line)
{
    size_t cap = 8, count = 0;
    char **argv = malloc(cap * sizeof *argv);
    char *word = malloc(strlen(line) + 1);
    const char *p = line;

    for (;;) {
        size_t len = 0;
        int quoted = 0;
        while (*p == ' ' || *p == '\t') p++;
        if (!*p) break;
        while (*p && (quoted || (*p != ' ' && *p != '\t'))) {
            size_t slashes = 0;
            while (*p == '\\') { slashes++; p++; }
            if (*p == '"') {
                for (; slashes >= 2; slashes -= 2) word[len++] = '\\';
                if (slashes) {
                    word[len++] = '"';
                } else if (quoted && p[1] == '"') {
                    word[len++] = '"';
                    p++;
                } else {
                    quoted = !quoted;
                }
                p++;
            } else {
                for (; slashes; slashes--) word[len++] = '\\';
                if (*p && (quoted || (*p != ' ' && *p != '\t'))) word[len++] = *p++;
            }
        }
        if (count + 2 > cap) argv = realloc(argv, (cap *= 2) * sizeof *argv);
        argv[count++] = strndup(word, len);
    }
    argv[count] = NULL;
    free(word);
    return argv;
}

int CreateProcessA(int application, const char *command_line, SECURITY_ATTRIBUTES *pa,
                   SECURITY_ATTRIBUTES *ta, int inherit, int flags, int environment,
                   int directory, STARTUPINFO *si, PROCESS_INFORMATION *pi)
{
    char **argv = split_words(command_line), *program, **w;
    posix_spawn_file_actions_t actions;
    pid_t pid;
    int ok;
    (void)application; (void)pa; (void)ta; (void)inherit; (void)flags; (void)environment;
    (void)directory;

    if (!argv[0]) {
        free(argv);
        return 0;
    }
    program = unix_path(argv[0]);
    /* A name with a folder is taken from the current folder; a bare name is looked for there
       first, then on PATH. */
    if (!strchr(program, '/') && access(program, X_OK) == 0) {
        char *here = malloc(strlen(program) + 3);
        sprintf(here, "./%s", program);
        free(program);
        program = here;
    }
    posix_spawn_file_actions_init(&actions);
    if (si->dwFlags & STARTF_USESTDHANDLES) {
        posix_spawn_file_actions_adddup2(&actions, si->hStdOutput, 1);
        posix_spawn_file_actions_adddup2(&actions, si->hStdError, 2);
        if (si->hStdOutput > 2) posix_spawn_file_actions_addclose(&actions, si->hStdOutput);
        if (si->hStdError > 2 && si->hStdError != si->hStdOutput)
            posix_spawn_file_actions_addclose(&actions, si->hStdError);
    }
    ok = posix_spawnp(&pid, program, &actions, NULL, argv, environ) == 0;
    posix_spawn_file_actions_destroy(&actions);
    for (w = argv; *w; w++) free(*w);
    free(argv);
    free(program);
    if (!ok) return 0;
    pi->hProcess = PROCESS_TAG | pid;
    pi->hThread = 0;
    pi->dwProcessId = pid;
    pi->dwThreadID = 0;
    return 1;
}

/* Windows' ReadFile does not end the text it reads: the caller's buffer keeps its length. */
int ReadFile(int handle, char *buffer, int count, int *bytes_read, int overlapped)
{
    ssize_t got;
    (void)overlapped;
    do {
        got = read(handle, buffer, count);
    } while (got < 0 && errno == EINTR);
    *bytes_read = got > 0 ? (int)got : 0;
    return got > 0;
}

int CloseHandle(int handle)
{
    if (handle & PROCESS_TAG) {
        int status;
        while (waitpid(handle & ~PROCESS_TAG, &status, 0) < 0 && errno == EINTR)
            ;
        return 1;
    }
    if (handle < 0 || handle >= (int)sizeof our_pipe || !our_pipe[handle]) return 0;
    our_pipe[handle] = 0;
    return close(handle) == 0;
}
