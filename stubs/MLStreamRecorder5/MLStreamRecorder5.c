/*
 * Plain stand-in for the native recorder library MLStreamRecorder5.dll, a device host that is not
 * to be had here. Mono loads this ELF shared object under that file name from the program's folder.
 * It holds only what the code reaches: ClientRecorder.GetErrorDescription (called by LogProcessor
 * when the converter's exit code is outside its range) through GetDescriptionFromHRESULT, which
 * writes a description of the code and returns 0. No device or stream is recorded.
 */
#include <stdio.h>
#include <string.h>

/* ClientRecorder passes its StringBuilder ByRef, so the buffer comes as a pointer to the text. */
int GetDescriptionFromHRESULT(int hr, char **buffer, int length)
{
  if (buffer == NULL || *buffer == NULL || length <= 0)
    return -1;
  unsigned int code = (unsigned int)hr;
  if ((code >> 16) == 0x8007u) /* FACILITY_WIN32: the low word is the system error code */
    snprintf(*buffer, (size_t)length, "System error %u (HRESULT 0x%08X)", code & 0xFFFFu, code);
  else
    snprintf(*buffer, (size_t)length, "Recorder error %d (HRESULT 0x%08X)", hr, code);
  return 0;
}
