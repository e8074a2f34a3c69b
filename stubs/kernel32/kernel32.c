/*
 * Stand-in for Windows' kernel32 on this machine: only GetPrivateProfileString, which
 * 001_SYDAZASMGR/src/SMGR_Client.cs imports with [DllImport("kernel32")] (ANSI strings, a
 * StringBuilder buffer of the given size). Built with gcc into libkernel32.so, which Mono
 * finds beside the program.
 *
 * It reads `[section]` and `key=value` lines from the file (section and key ignoring case,
 * spaces around key and value trimmed), copies the value, or def when the file, section or key
 * is missing, into retVal cut to size-1 characters, and returns the number of characters copied.
 */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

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

static int copy_out(const char *value, char *retVal, int size)
{
  int n;
  if (retVal == NULL || size <= 0)
    return 0;
  n = value ? (int)strlen(value) : 0;
  if (n > size - 1)
    n = size - 1;
  if (n > 0)
    memcpy(retVal, value, (size_t)n);
  retVal[n] = '\0';
  return n;
}

int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *retVal, int size, const char *filePath)
{
  char line[4096];
  int inSection = 0;
  FILE *f;

  if (section == NULL || key == NULL || filePath == NULL || (f = fopen(filePath, "r")) == NULL)
    return copy_out(def, retVal, size);

  while (fgets(line, sizeof line, f) != NULL) {
    char *text = trim(line);
    char *eq;
    if (*text == '[') {
      char *close = strchr(text, ']');
      if (close != NULL) {
        *close = '\0';
        inSection = strcasecmp(trim(text + 1), section) == 0;
      }
      continue;
    }
    if (!inSection || (eq = strchr(text, '=')) == NULL)
      continue;
    *eq = '\0';
    if (strcasecmp(trim(text), key) == 0) {
      int n = copy_out(trim(eq + 1), retVal, size);
      fclose(f);
      return n;
    }
  }
  fclose(f);
  return copy_out(def, retVal, size);
}
