/* Stand-in for wininet.dll (InternetGetConnectedState) on machines without Windows; Mono finds
 * it as libwininet.so beside the program. These machines reach out only through a configured
 * proxy, so with http_proxy set it reports a connection through the proxy, configured
 * (frmReflectometer.InternetStatus), and without one no connection. */
#include <stdlib.h>

#define INTERNET_CONNECTION_PROXY 0x04
#define INTERNET_CONNECTION_CONFIGURED 0x40

int InternetGetConnectedState(int *lpdwFlags, int dwReserved)
{
    const char *proxy = getenv("http_proxy");
    (void)dwReserved;
    if (proxy == NULL || *proxy == '\0') {
        *lpdwFlags = 0;
        return 0;
    }
    *lpdwFlags = INTERNET_CONNECTION_PROXY | INTERNET_CONNECTION_CONFIGURED;
    return 1;
}
