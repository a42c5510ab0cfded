/*
 * Stand-in for wininet's InternetGetConnectedState (Windows only), mapped by the service
 * client's <dllmap>: connected when any network interface but loopback is up with an address.
 */
#include <ifaddrs.h>
#include <net/if.h>
#include <sys/socket.h>
#include <stddef.h>

#define INTERNET_CONNECTION_LAN 0x02

int InternetGetConnectedState(int *flags, int reserved)
{
    struct ifaddrs *list, *ifa;
    int connected = 0;

    if (flags) *flags = 0;
    if (getifaddrs(&list) != 0) return 0;
    for (ifa = list; ifa; ifa = ifa->ifa_next) {
        if (ifa->ifa_addr && (ifa->ifa_flags & IFF_UP) && !(ifa->ifa_flags & IFF_LOOPBACK)
            && (ifa->ifa_addr->sa_family == AF_INET || ifa->ifa_addr->sa_family == AF_INET6)) {
            connected = 1;
            break;
        }
    }
    freeifaddrs(list);
    if (connected && flags) *flags = INTERNET_CONNECTION_LAN;
    return connected;
}
