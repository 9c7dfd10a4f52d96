/*
 * Stand-in for Dibalscop.dll, the Windows driver of the model 0 and 1 scales, for runs and tests
 * without the scales. A scale is a folder named by its IP address under the folder that
 * SCALES_DIR names (./scales without it): a scale that has a folder answers.
 * RegistersSend appends each register as a line to registers.txt in every answering scale's
 * folder. ReadRegister takes the first line of sales.txt there as the scale's next register.
 * Build: gcc -shared -fPIC -o Dibalscop.dll Dibalscop.c
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/file.h>
#include <sys/stat.h>
#include <unistd.h>

/* The service's DalbebexScale and DalbebexRegister structures, strings as UTF-8 char*. */
typedef struct {
    int masterAddress;
    char *ipAddress;
    int txPort;
    int rxPort;
    char *model;
    char *display;
    char *section;
    int group;
    char *logsPath;
} DalbebexScale;

typedef struct {
    char *reg;
    int sendCompleted;
} DalbebexRegister;

static void scale_path(char *out, size_t size, const char *ip, const char *file)
{
    const char *base = getenv("SCALES_DIR");
    snprintf(out, size, "%s/%s%s%s", base ? base : "scales", ip ? ip : "", file ? "/" : "", file ? file : "");
}

const char *RegistersSend(DalbebexScale *scales, int numberScales, DalbebexRegister *registers,
                          int numberRegisters, int showWindow, int closeTime)
{
    static __thread char result[4096];
    char path[4096];
    struct stat st;
    result[0] = 0;
    for (int s = 0; s < numberScales; s++) {
        scale_path(path, sizeof path, scales[s].ipAddress, NULL);
        FILE *f = NULL;
        if (stat(path, &st) == 0 && S_ISDIR(st.st_mode)) {
            scale_path(path, sizeof path, scales[s].ipAddress, "registers.txt");
            f = fopen(path, "a");
        }
        if (!f) {
            if (!result[0]) strcpy(result, "Scales not reached:");
            strncat(result, " ", sizeof result - strlen(result) - 1);
            strncat(result, scales[s].ipAddress ? scales[s].ipAddress : "", sizeof result - strlen(result) - 1);
            continue;
        }
        for (int r = 0; r < numberRegisters; r++)
            fprintf(f, "%s\n", registers[r].reg ? registers[r].reg : "");
        fclose(f);
    }
    return result[0] ? result : "OK";
}

/* Takes the first line of the scale's sales.txt; waits up to timeOut seconds for one. */
int ReadRegister(int *serverHandle, unsigned char *reg, const char *scaleIpAddress, int scalePortTx,
                 const char *pcIpAddress, int pcPorRx, int timeOut, const char *pathLogs)
{
    char path[4096];
    scale_path(path, sizeof path, scaleIpAddress, "sales.txt");
    for (int wait = 0; wait <= timeOut * 10; wait++) {
        if (wait) usleep(100000);
        FILE *f = fopen(path, "r+");
        if (!f) continue;
        flock(fileno(f), LOCK_EX);
        fseek(f, 0, SEEK_END);
        long size = ftell(f);
        rewind(f);
        char *text = malloc(size + 1);
        size_t got = fread(text, 1, size, f);
        text[got] = 0;
        /* Blank lines before the sale are dropped with it. */
        char *line = text + strspn(text, "\r\n");
        char *end = strchr(line, '\n');
        size_t length = end ? (size_t)(end - line) : strlen(line);
        if (line != text || length > 0) {
            size_t copied = length < 130 ? length : 130;
            memset(reg, 0, 130);
            memcpy(reg, line, copied);
            const char *rest = end ? end + 1 : line + length;
            rewind(f);
            fwrite(rest, 1, strlen(rest), f);
            fflush(f);
            if (ftruncate(fileno(f), (off_t)strlen(rest)) != 0) perror("ftruncate");
        }
        free(text);
        flock(fileno(f), LOCK_UN);
        fclose(f);
        if (length > 0) return (int)(length < 130 ? length : 130);
    }
    return 0;
}
