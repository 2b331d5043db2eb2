/* Stands in for: the HANA ODBC driver library. It is MariaDB's ODBC driver (libmaodbc.so, a
 * dependency of this library, so the driver manager finds every ODBC function there) with one
 * repair, made when this library loads: the driver counts UTF-16 text (SQL_C_WCHAR) with
 * libmariadb's utf16 character-length function, which looks at a unit's low byte only, so
 * every unit U+xxD8..U+xxDB (Hebrew yod, tet, kaf, final kaf; O-slash...) counts as half of a
 * surrogate pair: text read comes back short (System.Data.Odbc trusts the length), bound
 * parameters gain NULs. The driver multiplies its count by sizeof(SQLWCHAR), so counting every
 * unit as one (2 bytes) gives it the right lengths, surrogate pairs included.
 * Built by start.sh into the path that odbcinst.ini names. */
#include <stdint.h>
#include <sys/mman.h>
#include <unistd.h>

typedef struct {   /* MARIADB_CHARSET_INFO (mariadb_ctype.h) up to the member replaced */
  unsigned nr, state;
  const char *csname, *name, *dir;
  unsigned codepage;
  const char *encoding;
  unsigned char_minlen, char_maxlen;
  unsigned (*mb_charlen)(unsigned c);
} charset_info;
charset_info *mariadb_get_charset_by_name(const char *csname);

static unsigned unit_bytes(unsigned c) { (void)c; return 2; }

__attribute__((constructor)) static void repair_utf16(void)
{
  const char *names[] = { "utf16", "utf16le" };
  uintptr_t page = (uintptr_t)sysconf(_SC_PAGESIZE);
  for (int i = 0; i < 2; i++) {
    charset_info *cs = mariadb_get_charset_by_name(names[i]);
    if (!cs) continue;
    void *p = (void *)((uintptr_t)&cs->mb_charlen & ~(page - 1));   /* the table is read-only */
    if (mprotect(p, page, PROT_READ | PROT_WRITE) == 0) {
      cs->mb_charlen = unit_bytes;
      mprotect(p, page, PROT_READ);
    }
  }
}
