/*
 * Stand-in for an SAP system calling a registered RFC program, for the librfc32 stand-in: it
 * connects to the gateway that the registered program plays (RfcAcceptExt), calls a function with
 * the given import values and prints the values that come back, one NAME=value a line.
 *
 *   sapcaller -g HOST -x SERVICE -a PROGRAM_ID -f FUNCTION [NAME=value ...]
 *
 * HOST must be this machine (the gateway is on its loopback); service sapgwNN is port 3300 + NN.
 * Exit code 0 when the call answered OK, 1 otherwise.
 */
#include <arpa/inet.h>
#include <netdb.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/socket.h>
#include <unistd.h>

int main(int argc, char **argv) {
    const char *host = "localhost", *service = "sapgw00", *progid = NULL, *function = NULL;
    int i;
    for (i = 1; i + 1 < argc && argv[i][0] == '-'; i += 2) {
        switch (argv[i][1]) {
        case 'g': host = argv[i + 1]; break;
        case 'x': service = argv[i + 1]; break;
        case 'a': progid = argv[i + 1]; break;
        case 'f': function = argv[i + 1]; break;
        }
    }
    if (!progid || !function) {
        fprintf(stderr, "usage: sapcaller -g HOST -x SERVICE -a PROGRAM_ID -f FUNCTION [NAME=value ...]\n");
        return 2;
    }
    /* The host is this machine when a socket can be bound to any of its addresses, IPv4 or IPv6. */
    struct addrinfo hints = { .ai_socktype = SOCK_STREAM }, *ai, *p;
    int local = 0;
    if (!getaddrinfo(host, NULL, &hints, &ai)) {
        for (p = ai; p && !local; p = p->ai_next) {
            int fd = socket(p->ai_family, SOCK_STREAM, 0);
            local = fd >= 0 && !bind(fd, p->ai_addr, p->ai_addrlen);
            if (fd >= 0) close(fd);
        }
        freeaddrinfo(ai);
    }
    if (!local) {
        fprintf(stderr, "sapcaller: gateway host %s is not this machine\n", host);
        return 1;
    }
    /* The registered program plays its gateway on the loopback. */
    struct sockaddr_in addr = { .sin_family = AF_INET, .sin_addr.s_addr = htonl(INADDR_LOOPBACK) };
    addr.sin_port = htons(strncasecmp(service, "sapgw", 5) ? atoi(service) : 3300 + atoi(service + 5));
    int fd = socket(AF_INET, SOCK_STREAM, 0);
    if (connect(fd, (struct sockaddr *)&addr, sizeof addr)) {
        perror("sapcaller: gateway not reached");
        return 1;
    }
    FILE *out = fdopen(dup(fd), "w"), *in = fdopen(fd, "r");
    fprintf(out, "%s\n%s\n", progid, function);
    for (; i < argc; i++) fprintf(out, "%s\n", argv[i]);
    fprintf(out, "\n");
    fflush(out);
    char line[1100];
    int ok = 0, first = 1;
    while (fgets(line, sizeof line, in) && strcmp(line, "\n")) {
        if (first) { ok = !strcmp(line, "OK\n"); first = 0; if (ok) continue; }
        fputs(line, stdout);
    }
    fclose(out);
    fclose(in);
    return ok ? 0 : 1;
}
