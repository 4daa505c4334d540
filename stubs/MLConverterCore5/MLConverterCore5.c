/*
 * Stand-in for the native converter library MLConverterCore5.dll, which is not to be had here.
 * Mono loads this ELF shared object under that file name from the program's folder. Convert()
 * makes WMA (ASF) and AAC (ADTS) files by running Debian's ffmpeg.
 * Return values are the converter's return codes (ConverterReturnCode): 0 is Ok.
 */
#include <errno.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <time.h>
#include <unistd.h>

enum { OK = 0, SOURCE_FILE_NOT_FOUND = 3, INVALID_FORMAT = 4, CONVERTER_ERROR = 7, TIMEOUT = 14 };
enum { FORMAT_WMA = 11, FORMAT_AAC = 90 };
#define DEFAULT_TIMEOUT_MS 300000u

/* Paths arrive as UTF-16. */
static char *to_utf8(const uint16_t *s) {
  size_t n = 0;
  while (s[n]) n++;
  char *out = malloc(n * 4 + 1), *p = out;
  for (size_t i = 0; i < n; i++) {
    uint32_t c = s[i];
    if (c >= 0xD800 && c < 0xDC00 && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
      c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
    if (c < 0x80) *p++ = (char)c;
    else if (c < 0x800) { *p++ = (char)(0xC0 | c >> 6); *p++ = (char)(0x80 | (c & 0x3F)); }
    else if (c < 0x10000) { *p++ = (char)(0xE0 | c >> 12); *p++ = (char)(0x80 | (c >> 6 & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
    else { *p++ = (char)(0xF0 | c >> 18); *p++ = (char)(0x80 | (c >> 12 & 0x3F)); *p++ = (char)(0x80 | (c >> 6 & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
  }
  *p = 0;
  return out;
}

static int run_ffmpeg(char *const argv[], uint32_t timeoutMs) {
  pid_t pid = fork();
  if (pid < 0) return CONVERTER_ERROR;
  if (pid == 0) {
    execvp(argv[0], argv);
    _exit(127);
  }
  struct timespec begin, now, pause = {0, 10 * 1000 * 1000};
  clock_gettime(CLOCK_MONOTONIC, &begin);
  for (;;) {
    int status;
    pid_t r = waitpid(pid, &status, WNOHANG);
    if (r == pid) return WIFEXITED(status) && WEXITSTATUS(status) == 0 ? OK : CONVERTER_ERROR;
    if (r < 0 && errno != EINTR) return CONVERTER_ERROR;
    clock_gettime(CLOCK_MONOTONIC, &now);
    if ((uint64_t)(now.tv_sec - begin.tv_sec) * 1000 + (now.tv_nsec - begin.tv_nsec) / 1000000 >= timeoutMs) {
      kill(pid, SIGKILL);
      waitpid(pid, &status, 0);
      return TIMEOUT;
    }
    nanosleep(&pause, NULL);
  }
}

/* The whole source is converted; SourceMediaStart/Stop and DelayMs (the pipeline's pacing) are not used. */
int Convert(const uint16_t *outFilePath, const uint16_t *inFilePath, int inFormat, int outFormat,
            int inFrequency, int inChannels, int outFrequency, int outBitRate, int outChannels, int outKbps,
            int64_t *sourceMediaStart, int64_t *sourceMediaStop, uint32_t delayMs, uint32_t timeout) {
  const char *codec, *container;
  if (outFormat == FORMAT_WMA) { codec = "wmav2"; container = "asf"; }
  else if (outFormat == FORMAT_AAC) { codec = "aac"; container = "adts"; }
  else return INVALID_FORMAT;
  if (!outFilePath || !inFilePath || outFrequency <= 0 || outChannels < 1 || outChannels > 2 || outKbps <= 0) return INVALID_FORMAT;

  char *in = to_utf8(inFilePath), *out = to_utf8(outFilePath);
  struct stat st;
  int result;
  if (stat(in, &st) != 0) {
    result = SOURCE_FILE_NOT_FOUND;
  } else {
    char rate[16], channels[16], kbps[16];
    snprintf(rate, sizeof rate, "%d", outFrequency);
    snprintf(channels, sizeof channels, "%d", outChannels);
    snprintf(kbps, sizeof kbps, "%dk", outKbps);
    char *const argv[] = {"ffmpeg", "-nostdin", "-v", "error", "-y", "-i", in, "-vn", "-ar", rate, "-ac", channels,
                          "-c:a", (char *)codec, "-b:a", kbps, "-f", (char *)container, out, NULL};
    result = run_ffmpeg(argv, timeout ? timeout : DEFAULT_TIMEOUT_MS);
    if (result != OK) unlink(out);
  }
  free(in);
  free(out);
  return result;
}
