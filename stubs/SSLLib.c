/*
 * Stand-in for SSLLib, the native socket library of the Windows Mobile build, loaded by Mono as
 * libSSLLib.so. The sockets are real: plain TCP, and TLS through OpenSSL (SNI set, no certificate
 * check). The device's connection manager is a plain stand-in over this machine's network
 * interfaces. Strings come in as ANSI char*, each StringBuilder as a buffer of 1024 characters.
 */
#include <errno.h>
#include <net/if.h>
#include <netdb.h>
#include <poll.h>
#include <stdio.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>
#include <openssl/ssl.h>

#define TEXT_MAX 1024
#define MAX_HANDLES 4096

static SSL *ssl_of[MAX_HANDLES];
static SSL_CTX *ctx;

/* The TLS connection behind a handle, or NULL when the handle has none. */
static SSL *ssl_at(int h)
{
    return h >= 0 && h < MAX_HANDLES ? ssl_of[h] : NULL;
}

static void text(char *dst, const char *src)
{
    snprintf(dst, TEXT_MAX, "%s", src);
}

static int tcp_connect(const char *host, int port, char *err)
{
    struct addrinfo hints = {0}, *res, *ai;
    char service[16];
    int fd = -1, rc;

    hints.ai_socktype = SOCK_STREAM;
    snprintf(service, sizeof service, "%d", port);
    rc = getaddrinfo(host, service, &hints, &res);
    if (rc != 0) {
        snprintf(err, TEXT_MAX, "cannot resolve %s: %s", host, gai_strerror(rc));
        return -1;
    }
    for (ai = res; ai != NULL; ai = ai->ai_next) {
        fd = socket(ai->ai_family, ai->ai_socktype, ai->ai_protocol);
        if (fd < 0)
            continue;
        if (connect(fd, ai->ai_addr, ai->ai_addrlen) == 0)
            break;
        close(fd);
        fd = -1;
    }
    freeaddrinfo(res);
    if (fd < 0) {
        snprintf(err, TEXT_MAX, "cannot connect to %s:%d: %s", host, port, strerror(errno));
        return -1;
    }
    if (fd >= MAX_HANDLES) {
        close(fd);
        text(err, "too many open sockets");
        return -1;
    }
    snprintf(err, TEXT_MAX, "connected to %s:%d", host, port);
    return fd;
}

/* Waits up to timeout seconds: 1 when there is something to read, 0 when the time ran out.
 * Mono's garbage collector stops threads with signals, so an interrupted call is made again. */
static int wait_readable(int fd, int timeout)
{
    struct pollfd p = { fd, POLLIN, 0 };
    int rc;
    do
        rc = poll(&p, 1, timeout * 1000);
    while (rc < 0 && errno == EINTR);
    return rc < 0 ? -1 : rc;
}

int PLAINsocket(const char *host, int port, char *err)
{
    return tcp_connect(host, port, err);
}

int PLAINsend(int h, const char *buf, int *err)
{
    size_t len = strlen(buf), done = 0;
    while (done < len) {
        ssize_t n = send(h, buf + done, len - done, MSG_NOSIGNAL);
        if (n < 0 && errno == EINTR)
            continue;
        if (n < 0) {
            *err = errno;
            return -1;
        }
        done += (size_t)n;
    }
    *err = 0;
    return (int)done;
}

int PLAINrecv(int h, char *buf, int timeout, int *err)
{
    ssize_t n;
    int rc = wait_readable(h, timeout);
    buf[0] = 0;
    *err = 0;
    if (rc <= 0) {
        *err = rc < 0 ? errno : 0;
        return rc;
    }
    do
        n = recv(h, buf, TEXT_MAX - 1, 0);
    while (n < 0 && errno == EINTR);
    if (n <= 0) {
        *err = n < 0 ? errno : 0;
        return -1;
    }
    buf[n] = 0;
    return (int)n;
}

int PLAINsocketclose(int h, int *err)
{
    *err = 0;
    if (close(h) < 0) {
        *err = errno;
        return -1;
    }
    return 0;
}

int sslsocket(const char *host, int port, char *err)
{
    SSL *ssl;
    int fd = tcp_connect(host, port, err);
    if (fd < 0)
        return -1;
    if (ctx == NULL)
        ctx = SSL_CTX_new(TLS_client_method());
    ssl = SSL_new(ctx);
    SSL_set_fd(ssl, fd);
    SSL_set_tlsext_host_name(ssl, host);
    if (SSL_connect(ssl) != 1) {
        snprintf(err, TEXT_MAX, "TLS handshake with %s:%d failed", host, port);
        SSL_free(ssl);
        close(fd);
        return -1;
    }
    ssl_of[fd] = ssl;
    snprintf(err, TEXT_MAX, "connected to %s:%d with %s", host, port, SSL_get_version(ssl));
    return fd;
}

int sslsend(int h, const char *buf, int *err)
{
    SSL *ssl = ssl_at(h);
    int len = (int)strlen(buf), n;
    *err = 0;
    if (ssl == NULL)
        return -1;
    n = SSL_write(ssl, buf, len);
    if (n <= 0) {
        *err = SSL_get_error(ssl, n);
        return -1;
    }
    return n;
}

int sslrecv(int h, char *buf, int timeout, int *err)
{
    SSL *ssl = ssl_at(h);
    int n;
    buf[0] = 0;
    *err = 0;
    if (ssl == NULL)
        return -1;
    if (SSL_pending(ssl) == 0) {
        int rc = wait_readable(h, timeout);
        if (rc <= 0)
            return rc;
    }
    n = SSL_read(ssl, buf, TEXT_MAX - 1);
    if (n <= 0) {
        *err = SSL_get_error(ssl, n);
        return -1;
    }
    buf[n] = 0;
    return n;
}

int sslsocketclose(int h, int *err)
{
    SSL *ssl = ssl_at(h);
    *err = 0;
    if (ssl == NULL)
        return -1;
    SSL_shutdown(ssl);
    SSL_free(ssl);
    ssl_of[h] = NULL;
    return PLAINsocketclose(h, err);
}

int ensureconnmgrready(char *err)
{
    text(err, "ready");
    return 0;
}

/* Writes the name of the network interface at index, or returns -1 past the last one. */
int enumerateconnections(int index, char *name)
{
    struct if_nameindex *all = if_nameindex(), *i;
    int rc = -1;
    if (all == NULL)
        return -1;
    for (i = all; i->if_name != NULL; i++) {
        if (index-- == 0) {
            text(name, i->if_name);
            rc = 0;
            break;
        }
    }
    if_freenameindex(all);
    return rc;
}

int ensureconnected(char *err, const char *host, int use_specific, int index)
{
    char name[TEXT_MAX];
    struct addrinfo *res;

    if (use_specific && enumerateconnections(index, name) != 0) {
        snprintf(err, TEXT_MAX, "no connection at index %d", index);
        return -1;
    }
    if (strncmp(host, "http://", 7) == 0)
        host += 7;
    if (getaddrinfo(host, NULL, NULL, &res) != 0) {
        snprintf(err, TEXT_MAX, "cannot resolve %s", host);
        return -1;
    }
    freeaddrinfo(res);
    text(err, use_specific ? name : "any connection");
    return 0;
}
