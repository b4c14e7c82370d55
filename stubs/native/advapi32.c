/* Stand-in for advapi32's LogonUser that SyneTec declares (plain, A and W; Mono hands the strings
 * over as UTF-8 char*): the user name and password are checked against this machine's accounts
 * (the shadow entry, else the passwd entry) with crypt(). The domain and logon type are not used;
 * the token handle it gives is only for CloseHandle. */
#include <crypt.h>
#include <pwd.h>
#include <shadow.h>
#include <string.h>

int LogonUser(const char *user, const char *domain, const char *password, int type, int provider, void **token)
{
    struct spwd *sp;
    struct passwd *pw;
    const char *hash = NULL, *c;
    if (token) *token = NULL;
    if (!user || !password) return 0;
    sp = getspnam(user);
    if (sp) hash = sp->sp_pwdp;
    else if ((pw = getpwnam(user)) != NULL) hash = pw->pw_passwd;
    if (!hash || !*hash || *hash == '!' || *hash == '*') return 0;
    c = crypt(password, hash);
    if (!c || strcmp(c, hash) != 0) return 0;
    if (token) *token = (void *)1;
    return 1;
}

int LogonUserA(const char *user, const char *domain, const char *password, int type, int provider, void **token)
{
    return LogonUser(user, domain, password, type, provider, token);
}

int LogonUserW(const char *user, const char *domain, const char *password, int type, int provider, void **token)
{
    return LogonUser(user, domain, password, type, provider, token);
}
