/*
 * Stand-in for kernel32's GetPrivateProfileStringA (a Windows DLL), built as libkernel32.so:
 * reads one value from an ini file. The file name may use backslashes, as the program gives it.
 */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

static char *trim(char *s)
{
	char *e = s + strlen(s);
	while (isspace((unsigned char)*s)) s++;
	while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
	return s;
}

unsigned int GetPrivateProfileStringA(const char *lpAppName, const char *lpKeyName, const char *lpDefault,
	char *lpReturnedString, unsigned int nSize, const char *lpFileName)
{
	char path[4096], line[4096], value[4096], *p, *eq;
	const char *found = lpDefault ? lpDefault : "";
	int in_section = 0;
	size_t n;
	FILE *fp;

	snprintf(path, sizeof(path), "%s", lpFileName);
	for (p = path; *p; p++) if (*p == '\\') *p = '/';
	fp = fopen(path, "r");
	while (fp && fgets(line, sizeof(line), fp)) {
		p = trim(line);
		if (*p == '[') {
			if ((eq = strchr(p, ']')) != NULL) *eq = 0;
			in_section = strcasecmp(trim(p + 1), lpAppName) == 0;
		} else if (in_section && (eq = strchr(p, '=')) != NULL) {
			*eq = 0;
			if (strcasecmp(trim(p), lpKeyName) == 0) {
				snprintf(value, sizeof(value), "%s", trim(eq + 1));
				found = value;
				break;
			}
		}
	}
	if (fp) fclose(fp);
	if (nSize == 0) return 0;
	n = strlen(found);
	if (n > nSize - 1) n = nSize - 1;
	memcpy(lpReturnedString, found, n);
	lpReturnedString[n] = 0;
	return (unsigned int)n;
}
