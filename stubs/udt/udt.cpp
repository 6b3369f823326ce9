// Stand-in for udt.dll: the plain C names that 018 (UDT.dll) calls, exported over the C++ API
// of UDT 4.11 (Debian's libudt). Built into bin/libudtshim.so, to which UDT.dll.config maps
// "udt.dll". Values come as UDT.dll lays them out for Windows: Win32 BOOLs as int, fd_set as
// {count, handles...} of pointer size, the linger option as {short onoff, short time}.
// The exported names are those of glibc's socket calls: each is defined under another C++ name
// with an assembler label, and the library is loaded by Mono without RTLD_GLOBAL, so neither
// libudt nor anything else in the process binds to these.
#include <udt/udt.h>
#include <cstdlib>
#include <cstring>
#include <atomic>
#include <map>
#include <mutex>
#include <vector>
#include <stdint.h>

#define EXPORT(name) __asm__(#name) __attribute__((visibility("default")))

static int sock_family(int af) { return af == 23 ? AF_INET6 : af; }  // Windows AF_INET6 is 23

// Mono unloads the native libraries it loaded when it exits, while libudt's threads may still run:
// UDT.dll's cleanup may never come, and a socket made after it (the process listener starts again
// when its socket fails) keeps its threads. So the shim is linked with -z nodelete, which keeps it
// and libudt loaded until the process ends. This exit handler, registered after libudt's (the shim
// is initialised after it), stops UDT before libudt's static objects go, if UDT.dll's cleanup did not.
static std::atomic<int> started(0);
static void cleanup_at_exit() { while (started-- > 0) UDT::cleanup(); }
__attribute__((constructor)) static void register_cleanup() { atexit(cleanup_at_exit); }

int shim_startup() EXPORT(startup);
int shim_startup() { started++; return UDT::startup(); }

int shim_cleanup() EXPORT(cleanup);
int shim_cleanup() { started--; return UDT::cleanup(); }

int shim_socket(int af, int type, int protocol) EXPORT(socket);
int shim_socket(int af, int type, int protocol) { return UDT::socket(sock_family(af), type, protocol); }

int shim_bind(int u, const sockaddr* name, int namelen) EXPORT(bind);
int shim_bind(int u, const sockaddr* name, int namelen) { return UDT::bind(u, name, namelen); }

int shim_listen(int u, int backlog) EXPORT(listen);
int shim_listen(int u, int backlog) { return UDT::listen(u, backlog); }

int shim_accept(int u, sockaddr* addr, int* addrlen) EXPORT(accept);
int shim_accept(int u, sockaddr* addr, int* addrlen) { return UDT::accept(u, addr, addrlen); }

int shim_connect(int u, const sockaddr* name, int namelen) EXPORT(connect);
int shim_connect(int u, const sockaddr* name, int namelen) { return UDT::connect(u, name, namelen); }

int shim_close(int u) EXPORT(close);
int shim_close(int u) { return UDT::close(u); }

int shim_send(int u, const char* buf, int len, int flags) EXPORT(send);
int shim_send(int u, const char* buf, int len, int flags) { return UDT::send(u, buf, len, flags); }

int shim_recv(int u, char* buf, int len, int flags) EXPORT(recv);
// UDT's garbage collector closes a connection that the peer has ended within a second; a read
// that comes after that finds the socket closed rather than broken, and reads the end of the
// stream as one that came before does.
int shim_recv(int u, char* buf, int len, int flags)
{
    int result = UDT::recv(u, buf, len, flags);
    if (result == UDT::ERROR && UDT::getlasterror_code() == CUDTException::EINVSOCK && UDT::getsockstate(u) == CLOSED) return 0;
    return result;
}

int shim_sendmsg(int u, const char* buf, int len, int ttl, int inorder) EXPORT(sendmsg);
int shim_sendmsg(int u, const char* buf, int len, int ttl, int inorder)
{
    return UDT::sendmsg(u, buf, len, ttl, inorder != 0);
}

// UDT 4.11's blocking recvmsg drops a message that the peer's shutdown follows closely (it reads
// the message, then reports the lost connection): a blocking call waits here instead, then reads
// without blocking. Returns 0 when the receive timeout passes.
int shim_recvmsg(int u, char* buf, int len) EXPORT(recvmsg);
int shim_recvmsg(int u, char* buf, int len)
{
    bool sync = false, async = false;
    int timeout = -1, size = sizeof(sync);
    if (UDT::getsockopt(u, 0, UDT_RCVSYN, &sync, &size) == UDT::ERROR || !sync) return UDT::recvmsg(u, buf, len);
    size = sizeof(timeout);
    UDT::getsockopt(u, 0, UDT_RCVTIMEO, &timeout, &size);
    std::vector<UDTSOCKET> fds(1, u), readable, broken;
    if (UDT::selectEx(fds, &readable, NULL, &broken, timeout) == 0) return 0;
    UDT::setsockopt(u, 0, UDT_RCVSYN, &async, sizeof(async));
    int result = UDT::recvmsg(u, buf, len);
    UDT::setsockopt(u, 0, UDT_RCVSYN, &sync, sizeof(sync));
    return result;
}

// Windows fd_set: element 0 is the count, the handles follow; the ready ones are written back.
static void to_set(intptr_t* fds, ud_set& set) { for (intptr_t i = 1; fds && i <= fds[0]; i++) set.insert((int)fds[i]); }
static void from_set(intptr_t* fds, const ud_set& set)
{
    if (!fds) return;
    fds[0] = 0;
    for (ud_set::const_iterator i = set.begin(); i != set.end(); ++i) fds[++fds[0]] = *i;
}

int shim_select(int nfds, intptr_t* readfds, intptr_t* writefds, intptr_t* exceptfds, const int* timeout) EXPORT(select);
int shim_select(int nfds, intptr_t* readfds, intptr_t* writefds, intptr_t* exceptfds, const int* timeout)
{
    ud_set r, w, e;
    to_set(readfds, r); to_set(writefds, w); to_set(exceptfds, e);
    timeval tv = { timeout[0], timeout[1] };
    int n = UDT::select(nfds, readfds ? &r : NULL, writefds ? &w : NULL, exceptfds ? &e : NULL, &tv);
    if (n >= 0) { from_set(readfds, r); from_set(writefds, w); from_set(exceptfds, e); }
    return n;
}

int shim_setsockopt(int u, int level, int optname, const void* optval, int optlen) EXPORT(setsockopt);
int shim_setsockopt(int u, int level, int optname, const void* optval, int optlen)
{
    if (optname == UDT_LINGER)
    {
        const int16_t* win = (const int16_t*)optval;
        linger l = { win[0], win[1] };
        return UDT::setsockopt(u, level, UDT_LINGER, &l, sizeof(l));
    }
    if (optname == UDT_MAXBW && optlen == sizeof(int))
    {
        int64_t bw = *(const int*)optval;
        return UDT::setsockopt(u, level, UDT_MAXBW, &bw, sizeof(bw));
    }
    return UDT::setsockopt(u, level, (UDTOpt)optname, optval, optlen);
}

int shim_getsockopt(int u, int level, int optname, void* optval, int* optlen) EXPORT(getsockopt);
int shim_getsockopt(int u, int level, int optname, void* optval, int* optlen)
{
    union { linger l; char bytes[256]; } val;
    memset(&val, 0, sizeof(val));
    int len = sizeof(val);
    if (UDT::getsockopt(u, level, (UDTOpt)optname, &val, &len) == UDT::ERROR) return UDT::ERROR;
    if (optname == UDT_LINGER)
    {
        int16_t win[2] = { (int16_t)val.l.l_onoff, (int16_t)val.l.l_linger };
        memcpy(&val, win, len = sizeof(win));
    }
    if (len < (int)sizeof(int)) len = sizeof(int);  // bool options read as Int32
    memcpy(optval, &val, len);
    *optlen = len;
    return 0;
}

int shim_getpeername(int u, sockaddr* name, int* namelen) EXPORT(getpeername);
int shim_getpeername(int u, sockaddr* name, int* namelen) { return UDT::getpeername(u, name, namelen); }

int shim_getsockname(int u, sockaddr* name, int* namelen) EXPORT(getsockname);
int shim_getsockname(int u, sockaddr* name, int* namelen) { return UDT::getsockname(u, name, namelen); }

// Readable: data (or a message) waits, or a listener has a connection queued; broken: the
// connection is gone. Returns -1 for an unknown socket.
int shim_getsockstate(int u, int* readable, int* writable, int* broken) EXPORT(getsockstate);
int shim_getsockstate(int u, int* readable, int* writable, int* broken)
{
    int32_t events = 0;
    int len = sizeof(events);
    UDTSTATUS state = UDT::getsockstate(u);
    if (state == NONEXIST || UDT::getsockopt(u, 0, UDT_EVENT, &events, &len) == UDT::ERROR) return -1;
    *broken = (events & UDT_EPOLL_ERR) || state >= BROKEN;
    *readable = (events & UDT_EPOLL_IN) != 0;
    *writable = (events & UDT_EPOLL_OUT) != 0;
    return 0;
}

int shim_getlasterrorcode() EXPORT(getlasterrorcode);
int shim_getlasterrorcode() { return UDT::getlasterror_code(); }

// UDT.dll frees the message with Marshal.FreeHGlobal, which is free() here.
char* shim_getlasterrormessage() EXPORT(getlasterrormessage);
char* shim_getlasterrormessage() { return strdup(UDT::getlasterror_desc()); }

// The event notification back end hands Windows event handles, which have no counterpart here:
// on Linux UDT.dll uses the epoll back end.
int shim_assoc_event(int u, void* readEvent, void* writeEvent, void* closeEvent) EXPORT(assoc_event);
int shim_assoc_event(int u, void* readEvent, void* writeEvent, void* closeEvent) { return UDT::ERROR; }

// Debian's UDT 4.11 does not wake epoll when the peer shuts a connection down, so the shim keeps
// each epoll's sockets and reports a broken one as readable and writable, as UDT.dll expects.
static std::map<int, std::set<UDTSOCKET> > watched;
static std::mutex watchedLock;

extern "C" __attribute__((visibility("default"))) int udt_epoll_create() { return UDT::epoll_create(); }

extern "C" __attribute__((visibility("default"))) int udt_epoll_add(int eid, int u)
{
    std::lock_guard<std::mutex> lock(watchedLock);
    int result = UDT::epoll_add_usock(eid, u);
    if (result == 0) watched[eid].insert(u);
    return result;
}

extern "C" __attribute__((visibility("default"))) int udt_epoll_remove(int eid, int u)
{
    std::lock_guard<std::mutex> lock(watchedLock);
    watched[eid].erase(u);
    return UDT::epoll_remove_usock(eid, u);
}

extern "C" __attribute__((visibility("default"))) int udt_epoll_release(int eid)
{
    std::lock_guard<std::mutex> lock(watchedLock);
    watched.erase(eid);
    return UDT::epoll_release(eid);
}

// Writes the readable socket ids, then the writable ones; returns their count (more than len:
// nothing written), 0 on timeout, -2 for a bad argument, -1 on error.
extern "C" __attribute__((visibility("default")))
int udt_epoll_wait(int eid, int* buffer, int len, int* readReady, int* writeReady, int msTimeOut)
{
    if (buffer == NULL || len < 0) return -2;
    std::set<UDTSOCKET> r, w;
    *readReady = *writeReady = 0;
    {
        std::lock_guard<std::mutex> lock(watchedLock);
        std::set<UDTSOCKET>& socks = watched[eid];
        for (std::set<UDTSOCKET>::iterator i = socks.begin(); i != socks.end(); ++i)
            if (UDT::getsockstate(*i) >= BROKEN) { r.insert(*i); w.insert(*i); }
    }
    if (r.empty() && UDT::epoll_wait(eid, &r, &w, msTimeOut) == UDT::ERROR)
        return UDT::getlasterror_code() == CUDTException::ETIMEOUT ? 0 : -1;
    int count = (int)(r.size() + w.size());
    if (count > len) return count;
    for (std::set<UDTSOCKET>::iterator i = r.begin(); i != r.end(); ++i) *buffer++ = *i;
    for (std::set<UDTSOCKET>::iterator i = w.begin(); i != w.end(); ++i) *buffer++ = *i;
    *readReady = (int)r.size();
    *writeReady = (int)w.size();
    return count;
}
