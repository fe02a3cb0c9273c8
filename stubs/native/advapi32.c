/* Stand-in for advapi32 (a Windows DLL). SetServiceStatus: there is no Windows service control
 * manager here (mono-service runs the service), so the status is taken and TRUE returned.
 * LogonUserA/LogonUserW: a sign-in service that is not rebuilt; every logon is refused. */
int SetServiceStatus(void *handle, void *status)
{
    (void)handle;
    (void)status;
    return 1;
}

int LogonUserA(const char *user, const char *domain, const char *password, int type, int provider, void **token)
{
    (void)user; (void)domain; (void)password; (void)type; (void)provider;
    if (token) *token = 0;
    return 0;
}

int LogonUserW(const void *user, const void *domain, const void *password, int type, int provider, void **token)
{
    return LogonUserA(0, 0, 0, type, provider, token);
}

int LogonUser(const void *user, const void *domain, const void *password, int type, int provider, void **token)
{
    return LogonUserA(0, 0, 0, type, provider, token);
}
