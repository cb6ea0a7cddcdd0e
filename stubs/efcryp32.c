/* Stand-in for efcryp32, the Windows library that encrypts a DOL file, which can't be had here.
 * Only EFAST_EncryptDOL: the file is enciphered with RC4 under the key, behind a 40-character
 * record that marks it as encrypted. The folders may be given with Windows separators. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

enum { CRYPTO_SUCCESS = 0, CRYPTO_INVALID_KEY = 2, CRYPTO_DOL_OPEN_FAILURE = 4, CRYPTO_DOL_CREATE_FAILURE = 5 };

static void join(char *path, size_t size, const char *folder, const char *file)
{
	snprintf(path, size, "%s%s", folder, file);
	for (char *c = path; *c; c++)
		if (*c == '\\')
			*c = '/';
}

int EFAST_EncryptDOL(const char *key, const char *plain_folder, const char *cipher_folder, const char *file)
{
	char plain_path[4096], cipher_path[4096];
	size_t key_length = key ? strlen(key) : 0;
	if (key_length == 0)
		return CRYPTO_INVALID_KEY;
	join(plain_path, sizeof plain_path, plain_folder, file);
	join(cipher_path, sizeof cipher_path, cipher_folder, file);
	FILE *in = fopen(plain_path, "rb");
	if (!in)
		return CRYPTO_DOL_OPEN_FAILURE;
	FILE *out = fopen(cipher_path, "wb");
	if (!out) {
		fclose(in);
		return CRYPTO_DOL_CREATE_FAILURE;
	}
	fprintf(out, "0040****CRYPT%-26s#", "RC4");
	unsigned char s[256], t;
	for (int i = 0; i < 256; i++)
		s[i] = (unsigned char)i;
	for (int i = 0, j = 0; i < 256; i++) {
		j = (j + s[i] + (unsigned char)key[i % key_length]) & 255;
		t = s[i], s[i] = s[j], s[j] = t;
	}
	int c, i = 0, j = 0;
	while ((c = fgetc(in)) != EOF) {
		i = (i + 1) & 255;
		j = (j + s[i]) & 255;
		t = s[i], s[i] = s[j], s[j] = t;
		fputc(c ^ s[(s[i] + s[j]) & 255], out);
	}
	fclose(in);
	return fclose(out) == 0 ? CRYPTO_SUCCESS : CRYPTO_DOL_CREATE_FAILURE;
}
