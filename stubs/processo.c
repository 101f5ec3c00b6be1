/* Stand-in for businesslogcloud.exe and businesssyslog.exe, the main client and the syslog program, which are
   not in this repository: it only stays running until it is ended. Built with cc under each of those names,
   since Mono finds a process by the name of its native executable. */
#include <unistd.h>

int main(void) { for (;;) pause(); }
