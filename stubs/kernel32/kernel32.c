/* Stand-in for the one kernel32 function that LorroRio calls, which Windows has and these
 * machines lack: WritePrivateProfileStringA writes key=value under [section] of an INI file,
 * creating the file or the section when missing and replacing the value of an existing key.
 * Backslashes in the path are read as '/'. Returns nonzero on success, 0 on failure. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static int es_seccion(const char *linea, size_t largo, const char *seccion)
{
    size_t n = strlen(seccion);
    return largo == n + 2 && linea[0] == '[' && linea[n + 1] == ']' && strncasecmp(linea + 1, seccion, n) == 0;
}

static int es_clave(const char *linea, size_t largo, const char *clave)
{
    const char *igual = memchr(linea, '=', largo);
    size_t n = strlen(clave);
    if (!igual) return 0;
    while (linea < igual && (*linea == ' ' || *linea == '\t')) linea++;
    while (igual - linea > 0 && (igual[-1] == ' ' || igual[-1] == '\t')) igual--;
    return (size_t)(igual - linea) == n && strncasecmp(linea, clave, n) == 0;
}

int WritePrivateProfileStringA(const char *seccion, const char *clave, const char *valor, const char *ruta)
{
    char *camino, *texto = NULL, *p;
    long largo_texto = 0;
    size_t inicio = 0, fin = 0, largo;
    int en_seccion = 0, hallada = 0;
    FILE *f;

    if (!seccion || !clave || !valor || !ruta) return 0;
    camino = strdup(ruta);
    for (p = camino; *p; p++) if (*p == '\\') *p = '/';

    f = fopen(camino, "rb");
    if (f) {
        fseek(f, 0, SEEK_END);
        largo_texto = ftell(f);
        rewind(f);
        texto = malloc(largo_texto + 1);
        largo_texto = (long)fread(texto, 1, largo_texto, f);
        fclose(f);
    } else {
        texto = malloc(1);
    }
    texto[largo_texto] = 0;

    /* inicio..fin: the part of the file to replace with the new line; with no key found it is
     * empty and sits after the section's last line, or at the end of the file. */
    inicio = fin = largo_texto;
    for (p = texto; p < texto + largo_texto; p += largo) {
        char *salto = memchr(p, '\n', texto + largo_texto - p);
        size_t util;
        largo = salto ? (size_t)(salto - p) + 1 : (size_t)(texto + largo_texto - p);
        util = largo;
        while (util > 0 && (p[util - 1] == '\n' || p[util - 1] == '\r')) util--;
        if (util > 0 && p[0] == '[') {
            if (en_seccion) break;
            en_seccion = es_seccion(p, util, seccion);
            if (en_seccion) { hallada = 1; inicio = fin = p - texto + largo; }
        } else if (en_seccion) {
            if (es_clave(p, util, clave)) { inicio = p - texto; fin = inicio + largo; break; }
            if (util > 0) inicio = fin = p - texto + largo;
        }
    }

    f = fopen(camino, "wb");
    free(camino);
    if (!f) { free(texto); return 0; }
    fwrite(texto, 1, inicio, f);
    if (inicio > 0 && texto[inicio - 1] != '\n') fputs("\r\n", f);
    if (!hallada) fprintf(f, "[%s]\r\n", seccion);
    fprintf(f, "%s=%s\r\n", clave, valor);
    fwrite(texto + fin, 1, largo_texto - fin, f);
    free(texto);
    return fclose(f) == 0;
}
