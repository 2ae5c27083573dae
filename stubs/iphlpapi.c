/* Stand-in for SendARP of iphlpapi.dll, the Windows IP helper library, which Module1's
 * GetMacAddressString calls. It answers from the kernel's ARP table, /proc/net/arp, and sends
 * nothing. The src build compiles it into libiphlpapi.so, which Mono finds for "iphlpapi.dll". */
#include <arpa/inet.h>
#include <stdio.h>
#include <string.h>

#define ERROR_BAD_NET_NAME 67
#define ATF_COM 0x02 /* the entry is complete: its hardware address is known */

/* DestIP holds the IPv4 address's bytes in network order. Where the table has it, its six bytes
 * go into pMacAddr, *PhyAddrLen becomes 6 and 0 is returned; else the buffer is left as it is. */
int SendARP(unsigned int DestIP, unsigned int SrcIP, unsigned char *pMacAddr, unsigned int *PhyAddrLen)
{
    struct in_addr dest = { DestIP };
    char wanted[INET_ADDRSTRLEN], ip[64], line[256];
    unsigned int flags, mac[6];
    int found = 0;
    FILE *table = fopen("/proc/net/arp", "r");

    (void)SrcIP;
    if (table == NULL)
        return ERROR_BAD_NET_NAME;
    inet_ntop(AF_INET, &dest, wanted, sizeof wanted);
    fgets(line, sizeof line, table); /* the heading */
    while (!found && fgets(line, sizeof line, table) != NULL)
        found = sscanf(line, "%63s %*s %x %x:%x:%x:%x:%x:%x", ip, &flags,
                       &mac[0], &mac[1], &mac[2], &mac[3], &mac[4], &mac[5]) == 8
                && strcmp(ip, wanted) == 0 && (flags & ATF_COM);
    fclose(table);
    if (!found)
        return ERROR_BAD_NET_NAME;
    for (int i = 0; i < 6; i++)
        pMacAddr[i] = (unsigned char)mac[i];
    *PhyAddrLen = 6;
    return 0;
}
