/*
 * Stand-in for GetPrivateProfileStringA of kernel32, the Windows DLL that Form1 declares it from:
 * built into libkernel32.so beside the program, where Mono finds it. It reads the INI file:
 * [section] headers and key=value lines, section and key matched without regard to ASCII case.
 * Strings arrive as UTF-8; the path arrives as the caller built it, with backslashes.
 */
#include <stdio.h>
#include <string.h>

static char *trim(char *text)
{
    char *end;

    while (*text == ' ' || *text == '\t')
        text++;
    end = text + strlen(text);
    while (end > text && (end[-1] == ' ' || end[-1] == '\t' || end[-1] == '\r' || end[-1] == '\n'))
        *--end = '\0';
    return text;
}

static int same_name(const char *a, const char *b)
{
    for (; *a != '\0' && *b != '\0'; a++, b++) {
        char x = (*a >= 'a' && *a <= 'z') ? *a - 32 : *a;
        char y = (*b >= 'a' && *b <= 'z') ? *b - 32 : *b;
        if (x != y)
            return 0;
    }
    return *a == *b;
}

/* Copies value into buffer, cut to fit with its NUL, and returns the length copied. */
static unsigned int copy_value(const char *value, char *buffer, unsigned int size)
{
    size_t length = strlen(value);

    if (size == 0)
        return 0;
    if (length > size - 1)
        length = size - 1;
    memcpy(buffer, value, length);
    buffer[length] = '\0';
    return (unsigned int)length;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key, const char *default_value,
                                      char *buffer, unsigned int size, const char *file_name)
{
    char path[4096];
    char line[4096];
    int in_section = 0;
    size_t i;
    FILE *file;

    snprintf(path, sizeof path, "%s", file_name);
    for (i = 0; path[i] != '\0'; i++)
        if (path[i] == '\\')
            path[i] = '/';

    file = fopen(path, "r");
    if (file != NULL) {
        while (fgets(line, sizeof line, file) != NULL) {
            char *text = trim(line);
            char *mark;

            if (*text == '[' && (mark = strchr(text, ']')) != NULL) {
                *mark = '\0';
                in_section = same_name(trim(text + 1), section);
            } else if (in_section && (mark = strchr(text, '=')) != NULL) {
                *mark = '\0';
                if (same_name(trim(text), key)) {
                    fclose(file);
                    return copy_value(trim(mark + 1), buffer, size);
                }
            }
        }
        fclose(file);
    }
    return copy_value(default_value != NULL ? default_value : "", buffer, size);
}
