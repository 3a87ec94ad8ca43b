/* Stand-in for the NDI runtime (Processing.NDI.Lib.dll): senders, finders and receivers on this machine. A receiver joins a
   sender of its own process directly; a sender also listens on 127.0.0.1 (the port in its address) and lists itself in
   /tmp/ndi-standin-<uid>/<port>, so that finders and receivers of other processes reach it over TCP. */
/* A sender's connection metadata may hold <capabilities ptz="true" recording="true" web_control="URL"/>; PTZ calls
   report the receiver's PTZ state to the sender as <ptz .../> metadata. */
#include <arpa/inet.h>
#include <dirent.h>
#include <errno.h>
#include <pthread.h>
#include <signal.h>
#include <stdbool.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

typedef struct { const char *p_ndi_name, *p_ip_address; } source_t;
typedef struct { bool show_local_sources; const char *p_groups, *p_extra_ips; } find_create_t;
typedef struct { const char *p_ndi_name, *p_groups; bool clock_video, clock_audio; } send_create_t;
typedef struct { source_t source; int color_format, bandwidth; bool allow_video_fields; const char *p_ndi_name; } recv_create_v3_t;
typedef struct { int xres, yres, fourcc, frame_rate_N, frame_rate_D; float aspect; int frame_format_type;
                 int64_t timecode; uint8_t *p_data; int line_stride; char *p_metadata; int64_t timestamp; } video_t;
typedef struct { int sample_rate, no_channels, no_samples; int64_t timecode; float *p_data; int channel_stride;
                 char *p_metadata; int64_t timestamp; } audio_t;
typedef struct { int length; int64_t timecode; char *p_data; } meta_t;
typedef struct { bool on_program, on_preview; } tally_t;
typedef struct { int64_t start_time, last_time; } rec_times_t;

enum { T_NONE = 0, T_VIDEO = 1, T_AUDIO = 2, T_META = 3, T_TALLY = 4, T_HELLO = 5 };
enum { FOURCC_UYVY = 0x59565955, FOURCC_BGRA = 0x41524742, FOURCC_BGRX = 0x58524742 };
enum { BW_METADATA_ONLY = -10, BW_AUDIO_ONLY = 10, COLOR_BGRX_BGRA = 0 };
#define MAX_QUEUE 64

typedef struct item { int type; video_t v; audio_t a; meta_t m; struct item *next; } item_t;
typedef struct { item_t *head, *tail; int count; } queue_t;

typedef struct sender {
    char *name, *short_name, url[32];
    int listen_fd; pthread_t listener;
    queue_t in;                 /* metadata from receivers */
    char **conn_meta; int n_conn_meta;
    tally_t last_tally; struct sender *next;
} sender_t;

typedef struct receiver {
    char *want_name, *want_url; sender_t *src;
    int color_format, bandwidth; queue_t q; tally_t tally;
    float pan, tilt, zoom, focus, pan_speed, tilt_speed, zoom_speed, focus_speed; bool auto_focus;
    bool recording; int64_t rec_start; char *rec_file;
    int fd; bool proxy, closed; pthread_t thread;   /* the TCP connection of a sender in another process */
    struct receiver *next;
} receiver_t;

typedef struct { bool show_local; source_t *list; int count; } finder_t;

static pthread_mutex_t g_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t g_cond = PTHREAD_COND_INITIALIZER;
static sender_t *g_senders;
static receiver_t *g_receivers;

static int64_t now_100ns(void) {
    struct timespec t; clock_gettime(CLOCK_REALTIME, &t);
    return (int64_t)t.tv_sec * 10000000 + t.tv_nsec / 100;
}
static char *dup_str(const char *s) { return s ? strdup(s) : NULL; }
static void *dup_mem(const void *p, size_t n) { void *r = malloc(n ? n : 1); if (p && n) memcpy(r, p, n); return r; }

/* Waits on the shared condition until pred holds or timeout_ms passes; the lock is held. */
#define WAIT_UNTIL(pred, timeout_ms) do { \
    struct timespec dl; clock_gettime(CLOCK_REALTIME, &dl); \
    dl.tv_sec += (timeout_ms) / 1000; dl.tv_nsec += (long)((timeout_ms) % 1000) * 1000000; \
    if (dl.tv_nsec >= 1000000000) { dl.tv_sec++; dl.tv_nsec -= 1000000000; } \
    while (!(pred)) if (pthread_cond_timedwait(&g_cond, &g_lock, &dl) != 0) break; } while (0)

static void free_item(item_t *it) {
    if (it->type == T_VIDEO) { free(it->v.p_data); free(it->v.p_metadata); }
    else if (it->type == T_AUDIO) free(it->a.p_data);
    else if (it->type == T_META) free(it->m.p_data);
    free(it);
}
static item_t *pop(queue_t *q) {
    item_t *it = q->head;
    if (it) { q->head = it->next; if (!q->head) q->tail = NULL; q->count--; }
    return it;
}
static void push(queue_t *q, item_t *it) {
    it->next = NULL;
    if (q->tail) q->tail->next = it; else q->head = it;
    q->tail = it; q->count++;
    while (q->count > MAX_QUEUE) free_item(pop(q));
    pthread_cond_broadcast(&g_cond);
}
static void clear(queue_t *q) { item_t *it; while ((it = pop(q))) free_item(it); }

static item_t *meta_item(const char *xml, int64_t timecode) {
    item_t *it = calloc(1, sizeof(item_t));
    it->type = T_META; it->m.length = (int)strlen(xml) + 1; it->m.timecode = timecode; it->m.p_data = strdup(xml);
    return it;
}

/* Value of attribute attr in the sender's <capabilities/> connection metadata, or NULL. */
static char *capability(sender_t *s, const char *attr) {
    char key[64]; snprintf(key, sizeof key, " %s=\"", attr);
    for (int i = 0; s && i < s->n_conn_meta; i++) {
        const char *c = strstr(s->conn_meta[i], "<capabilities");
        const char *p = c ? strstr(c, key) : NULL;
        if (p) { p += strlen(key); const char *e = strchr(p, '"'); if (e) return strndup(p, e - p); }
    }
    return NULL;
}
static bool capability_on(sender_t *s, const char *attr) {
    char *v = capability(s, attr); bool on = v && strcmp(v, "true") == 0; free(v); return on;
}

/* ---- across processes: each item goes as a header holding the frame's fields, then its data and metadata text ---- */
typedef struct { int type, len; union { video_t v; audio_t a; meta_t m; tally_t t; int hello[2]; } u; } wire_t;

static bool send_all(int fd, const void *p, size_t n) {
    while (n) { ssize_t k = send(fd, p, n, MSG_NOSIGNAL); if (k <= 0) return false; p = (const char *)p + k; n -= k; }
    return true;
}
static bool recv_all(int fd, void *p, size_t n) {
    while (n) { ssize_t k = recv(fd, p, n, 0); if (k <= 0) return false; p = (char *)p + k; n -= k; }
    return true;
}
static bool send_item(int fd, const item_t *it) {
    wire_t w = { it->type }; const char *data = NULL, *text = NULL; size_t n = 0, tn = 0;
    if (it->type == T_VIDEO) { w.u.v = it->v; data = (char *)it->v.p_data; n = (size_t)it->v.line_stride * it->v.yres; text = it->v.p_metadata; }
    else if (it->type == T_AUDIO) { w.u.a = it->a; data = (char *)it->a.p_data; n = (size_t)it->a.channel_stride * it->a.no_channels; }
    else if (it->type == T_META) { w.u.m = it->m; data = it->m.p_data; n = strlen(data) + 1; }
    if (text) tn = strlen(text) + 1;
    w.len = (int)(n + tn);
    return send_all(fd, &w, sizeof w) && send_all(fd, data, n) && send_all(fd, text, tn);
}
/* Reads one item; tally and hello carry their values in w only. NULL when the connection ends. */
static item_t *recv_item(int fd, wire_t *w) {
    if (!recv_all(fd, w, sizeof *w) || w->len < 0) return NULL;
    char *buf = malloc((size_t)w->len + 1);
    if (!recv_all(fd, buf, w->len)) { free(buf); return NULL; }
    buf[w->len] = 0;
    item_t *it = calloc(1, sizeof(item_t));
    it->type = w->type;
    if (w->type == T_VIDEO) {
        size_t n = (size_t)w->u.v.line_stride * w->u.v.yres;
        it->v = w->u.v; it->v.p_data = (uint8_t *)buf; it->v.p_metadata = (size_t)w->len > n ? strdup(buf + n) : NULL;
    } else if (w->type == T_AUDIO) { it->a = w->u.a; it->a.p_data = (float *)buf; it->a.p_metadata = NULL; }
    else if (w->type == T_META) { it->m = w->u.m; it->m.p_data = buf; }
    else free(buf);
    return it;
}

static void registry_dir(char *buf, size_t n) { snprintf(buf, n, "/tmp/ndi-standin-%d", (int)getuid()); }
/* Next sender that another running process lists; entries of ended processes are removed. */
static bool registry_next(DIR *d, const char *dir, int *port, char *name, size_t n) {
    struct dirent *e; char path[300], fmt[32]; int pid;
    snprintf(fmt, sizeof fmt, "%%d\n%%%zu[^\n]", n - 1);
    while ((e = readdir(d))) {
        if ((*port = atoi(e->d_name)) <= 0) continue;
        snprintf(path, sizeof path, "%s/%s", dir, e->d_name);
        FILE *f = fopen(path, "r"); if (!f) continue;
        bool ok = fscanf(f, fmt, &pid, name) == 2; fclose(f);
        if (!ok || pid == getpid()) continue;
        if (kill(pid, 0) != 0 && errno != EPERM) { unlink(path); continue; }
        return true;
    }
    return false;
}

/* Receiving side: the frames a sender of another process writes go to the receiver's queue. */
static void *remote_reader(void *p) {
    receiver_t *r = p; wire_t w; item_t *it;
    while ((it = recv_item(r->fd, &w))) {
        pthread_mutex_lock(&g_lock);
        push(&r->q, it);
        pthread_mutex_unlock(&g_lock);
    }
    return NULL;
}
static void connect_remote(receiver_t *r) {
    char dir[64], name[512], url[32]; int port; DIR *d;
    registry_dir(dir, sizeof dir);
    if (!(d = opendir(dir))) return;
    while (r->fd < 0 && registry_next(d, dir, &port, name, sizeof name)) {
        snprintf(url, sizeof url, "127.0.0.1:%d", port);
        if (!(r->want_name ? strcmp(r->want_name, name) == 0 : r->want_url && strcmp(r->want_url, url) == 0)) continue;
        struct sockaddr_in a = { .sin_family = AF_INET, .sin_port = htons(port), .sin_addr.s_addr = htonl(INADDR_LOOPBACK) };
        int fd = socket(AF_INET, SOCK_STREAM, 0);
        wire_t w = { T_HELLO }; w.u.hello[0] = r->color_format; w.u.hello[1] = r->bandwidth;
        if (connect(fd, (struct sockaddr *)&a, sizeof a) != 0 || !send_all(fd, &w, sizeof w)) { close(fd); continue; }
        r->fd = fd;
        pthread_create(&r->thread, NULL, remote_reader, r);
    }
    closedir(d);
}

static void try_connect(receiver_t *r) {
    if (r->src || r->proxy) return;
    for (sender_t *s = g_senders; s; s = s->next) {
        if ((r->want_name && strcmp(r->want_name, s->name) == 0) || (!r->want_name && r->want_url && strcmp(r->want_url, s->url) == 0)) {
            r->src = s;
            for (int i = 0; i < s->n_conn_meta; i++) push(&r->q, meta_item(s->conn_meta[i], now_100ns()));
            pthread_cond_broadcast(&g_cond);
            return;
        }
    }
    if (r->fd < 0) connect_remote(r);
}

/* Sending side: a connection from another process is a receiver in the list whose queue a thread writes to the socket. */
static void *proxy_writer(void *p) {
    receiver_t *r = p;
    pthread_mutex_lock(&g_lock);
    while (!r->closed) {
        WAIT_UNTIL(r->q.head || r->closed, 1000);
        item_t *it = pop(&r->q);
        if (!it) continue;
        pthread_mutex_unlock(&g_lock);
        bool ok = send_item(r->fd, it);
        free_item(it);
        pthread_mutex_lock(&g_lock);
        if (!ok) break;
    }
    pthread_mutex_unlock(&g_lock);
    shutdown(r->fd, SHUT_RDWR);
    return NULL;
}
static void *proxy_reader(void *p) {
    receiver_t *r = p; wire_t w; item_t *it = recv_item(r->fd, &w); pthread_t writer; bool alive = false;
    if (it && w.type == T_HELLO) {
        r->color_format = w.u.hello[0]; r->bandwidth = w.u.hello[1];
        pthread_mutex_lock(&g_lock);
        for (sender_t *s = g_senders; s; s = s->next) alive |= s == r->src;
        if (alive) {
            r->next = g_receivers; g_receivers = r;
            for (int i = 0; i < r->src->n_conn_meta; i++) push(&r->q, meta_item(r->src->conn_meta[i], now_100ns()));
        }
        pthread_mutex_unlock(&g_lock);
    }
    if (it) free_item(it);
    if (alive) {
        pthread_create(&writer, NULL, proxy_writer, r);
        while ((it = recv_item(r->fd, &w))) {
            pthread_mutex_lock(&g_lock);
            if (w.type == T_TALLY) { r->tally = w.u.t; pthread_cond_broadcast(&g_cond); }
            else if (w.type == T_META && r->src) { push(&r->src->in, it); it = NULL; }
            pthread_mutex_unlock(&g_lock);
            if (it) free_item(it);
        }
        pthread_mutex_lock(&g_lock);
        r->closed = true;
        for (receiver_t **pp = &g_receivers; *pp; pp = &(*pp)->next) if (*pp == r) { *pp = r->next; break; }
        clear(&r->q);
        pthread_cond_broadcast(&g_cond);
        pthread_mutex_unlock(&g_lock);
        pthread_join(writer, NULL);
    }
    close(r->fd); free(r);
    return NULL;
}
static void *sender_listen(void *p) {
    sender_t *s = p; int fd; pthread_t t;
    while ((fd = accept(s->listen_fd, NULL, NULL)) >= 0) {
        receiver_t *r = calloc(1, sizeof(receiver_t));
        r->src = s; r->fd = fd; r->proxy = true;
        pthread_create(&t, NULL, proxy_reader, r); pthread_detach(t);
    }
    return NULL;
}

bool NDIlib_initialize(void) { return true; }
const char *NDIlib_version(void) { return "NDI stand-in 1.0"; }

/* ---- find ---- */
void *NDIlib_find_create_v2(const find_create_t *c) {
    finder_t *f = calloc(1, sizeof(finder_t));
    f->show_local = c ? c->show_local_sources : true;
    return f;
}
void NDIlib_find_destroy(void *p) {
    finder_t *f = p; if (!f) return;
    for (int i = 0; i < f->count; i++) { free((void *)f->list[i].p_ndi_name); free((void *)f->list[i].p_ip_address); }
    free(f->list); free(f);
}
static void add_source(finder_t *f, const char *name, const char *url) {
    f->list = realloc(f->list, sizeof(source_t) * (f->count + 1));
    f->list[f->count].p_ndi_name = strdup(name); f->list[f->count++].p_ip_address = strdup(url);
}
/* Every sender runs on this machine, so all are local sources: this process's first, then those of the others. */
const source_t *NDIlib_find_get_current_sources(void *p, int *n) {
    finder_t *f = p;
    pthread_mutex_lock(&g_lock);
    for (int i = 0; i < f->count; i++) { free((void *)f->list[i].p_ndi_name); free((void *)f->list[i].p_ip_address); }
    free(f->list); f->list = NULL; f->count = 0;
    if (f->show_local) {
        char dir[64], name[512], url[32]; int port; DIR *d;
        for (sender_t *s = g_senders; s; s = s->next) add_source(f, s->name, s->url);
        registry_dir(dir, sizeof dir);
        if ((d = opendir(dir))) {
            while (registry_next(d, dir, &port, name, sizeof name)) { snprintf(url, sizeof url, "127.0.0.1:%d", port); add_source(f, name, url); }
            closedir(d);
        }
    }
    pthread_mutex_unlock(&g_lock);
    *n = f->count;
    return f->count ? f->list : NULL;
}

/* ---- send ---- */
void *NDIlib_send_create(const send_create_t *c) {
    if (!c || !c->p_ndi_name) return NULL;
    char host[64] = "localhost"; gethostname(host, sizeof host - 1);
    sender_t *s = calloc(1, sizeof(sender_t));
    s->short_name = strdup(c->p_ndi_name);
    s->name = malloc(strlen(host) + strlen(c->p_ndi_name) + 4);
    sprintf(s->name, "%s (%s)", host, c->p_ndi_name);
    struct sockaddr_in a = { .sin_family = AF_INET, .sin_addr.s_addr = htonl(INADDR_LOOPBACK) }; socklen_t an = sizeof a;
    char path[128]; FILE *f;
    s->listen_fd = socket(AF_INET, SOCK_STREAM, 0);
    bind(s->listen_fd, (struct sockaddr *)&a, sizeof a); listen(s->listen_fd, 8);
    getsockname(s->listen_fd, (struct sockaddr *)&a, &an);
    snprintf(s->url, sizeof s->url, "127.0.0.1:%d", ntohs(a.sin_port));
    pthread_create(&s->listener, NULL, sender_listen, s);
    pthread_mutex_lock(&g_lock);
    s->next = g_senders; g_senders = s;
    for (receiver_t *r = g_receivers; r; r = r->next) try_connect(r);
    pthread_mutex_unlock(&g_lock);
    registry_dir(path, sizeof path); mkdir(path, 0700);
    snprintf(path + strlen(path), sizeof path - strlen(path), "/%d", ntohs(a.sin_port));
    if ((f = fopen(path, "w"))) { fprintf(f, "%d\n%s\n", (int)getpid(), s->name); fclose(f); }
    return s;
}
void NDIlib_send_clear_connection_metadata(void *p) {
    sender_t *s = p;
    pthread_mutex_lock(&g_lock);
    for (int i = 0; i < s->n_conn_meta; i++) free(s->conn_meta[i]);
    free(s->conn_meta); s->conn_meta = NULL; s->n_conn_meta = 0;
    pthread_mutex_unlock(&g_lock);
}
void NDIlib_send_destroy(void *p) {
    sender_t *s = p; if (!s) return;
    char path[128];
    registry_dir(path, sizeof path);
    snprintf(path + strlen(path), sizeof path - strlen(path), "/%s", strchr(s->url, ':') + 1);
    unlink(path);
    shutdown(s->listen_fd, SHUT_RDWR); pthread_join(s->listener, NULL); close(s->listen_fd);
    NDIlib_send_clear_connection_metadata(s);
    pthread_mutex_lock(&g_lock);
    for (sender_t **pp = &g_senders; *pp; pp = &(*pp)->next) if (*pp == s) { *pp = s->next; break; }
    for (receiver_t *r = g_receivers; r; r = r->next) if (r->src == s) { r->src = NULL; if (r->proxy) shutdown(r->fd, SHUT_RDWR); }
    clear(&s->in);
    pthread_cond_broadcast(&g_cond);
    pthread_mutex_unlock(&g_lock);
    free(s->name); free(s->short_name); free(s);
}
void NDIlib_send_add_connection_metadata(void *p, const meta_t *m) {
    sender_t *s = p;
    pthread_mutex_lock(&g_lock);
    s->conn_meta = realloc(s->conn_meta, sizeof(char *) * (s->n_conn_meta + 1));
    s->conn_meta[s->n_conn_meta++] = strdup(m->p_data ? m->p_data : "");
    pthread_mutex_unlock(&g_lock);
}

static uint8_t clip(int v) { return v < 0 ? 0 : v > 255 ? 255 : (uint8_t)v; }
/* UYVY to BGRX with the BT.601 video-range matrix. */
static uint8_t *uyvy_to_bgrx(const video_t *v, int stride) {
    uint8_t *out = malloc((size_t)v->xres * 4 * v->yres);
    for (int y = 0; y < v->yres; y++) {
        const uint8_t *in = v->p_data + (size_t)y * stride; uint8_t *o = out + (size_t)y * v->xres * 4;
        for (int x = 0; x < v->xres; x++) {
            int c = in[(x & ~1) * 2 + 1 + (x & 1) * 2] - 16, d = in[(x & ~1) * 2] - 128, e = in[(x & ~1) * 2 + 2] - 128;
            o[x * 4 + 0] = clip((298 * c + 516 * d + 128) >> 8);
            o[x * 4 + 1] = clip((298 * c - 100 * d - 208 * e + 128) >> 8);
            o[x * 4 + 2] = clip((298 * c + 409 * e + 128) >> 8);
            o[x * 4 + 3] = 255;
        }
    }
    return out;
}

void NDIlib_send_send_video_v2(void *p, const video_t *v) {
    sender_t *s = p;
    int stride = v->line_stride ? v->line_stride : v->xres * (v->fourcc == FOURCC_UYVY ? 2 : 4);
    pthread_mutex_lock(&g_lock);
    for (receiver_t *r = g_receivers; r; r = r->next) {
        if (r->src != s || r->bandwidth == BW_AUDIO_ONLY || r->bandwidth == BW_METADATA_ONLY) continue;
        item_t *it = calloc(1, sizeof(item_t));
        it->type = T_VIDEO; it->v = *v;
        if (v->timecode == INT64_MAX) it->v.timecode = now_100ns();
        it->v.timestamp = now_100ns();
        if (v->fourcc == FOURCC_UYVY && r->color_format == COLOR_BGRX_BGRA) {
            it->v.p_data = uyvy_to_bgrx(v, stride); it->v.fourcc = FOURCC_BGRX; it->v.line_stride = v->xres * 4;
        } else {
            it->v.p_data = dup_mem(v->p_data, (size_t)stride * v->yres); it->v.line_stride = stride;
        }
        it->v.p_metadata = dup_str(v->p_metadata);
        push(&r->q, it);
    }
    pthread_mutex_unlock(&g_lock);
}
void NDIlib_send_send_audio_v2(void *p, const audio_t *a) {
    sender_t *s = p;
    int stride = a->channel_stride ? a->channel_stride : a->no_samples * 4;
    pthread_mutex_lock(&g_lock);
    for (receiver_t *r = g_receivers; r; r = r->next) {
        if (r->src != s || r->bandwidth == BW_METADATA_ONLY) continue;
        item_t *it = calloc(1, sizeof(item_t));
        it->type = T_AUDIO; it->a = *a;
        if (a->timecode == INT64_MAX) it->a.timecode = now_100ns();
        it->a.timestamp = now_100ns(); it->a.channel_stride = stride; it->a.p_metadata = NULL;
        it->a.p_data = dup_mem(a->p_data, (size_t)stride * a->no_channels);
        push(&r->q, it);
    }
    pthread_mutex_unlock(&g_lock);
}
void NDIlib_send_send_metadata(void *p, const meta_t *m) {
    sender_t *s = p;
    pthread_mutex_lock(&g_lock);
    for (receiver_t *r = g_receivers; r; r = r->next)
        if (r->src == s) push(&r->q, meta_item(m->p_data ? m->p_data : "", m->timecode == INT64_MAX ? now_100ns() : m->timecode));
    pthread_mutex_unlock(&g_lock);
}
int NDIlib_send_capture(void *p, meta_t *m, unsigned timeout_ms) {
    sender_t *s = p;
    pthread_mutex_lock(&g_lock);
    WAIT_UNTIL(s->in.head, timeout_ms);
    item_t *it = pop(&s->in);
    pthread_mutex_unlock(&g_lock);
    if (!it) return T_NONE;
    *m = it->m; free(it);
    return T_META;
}
static int connections(sender_t *s) {
    int n = 0;
    for (receiver_t *r = g_receivers; r; r = r->next) if (r->src == s) n++;
    return n;
}
unsigned NDIlib_send_get_no_connections(void *p, unsigned timeout_ms) {
    pthread_mutex_lock(&g_lock);
    WAIT_UNTIL(connections(p) > 0, timeout_ms);
    int n = connections(p);
    pthread_mutex_unlock(&g_lock);
    return n;
}
static tally_t tally_of(sender_t *s) {
    tally_t t = { false, false };
    for (receiver_t *r = g_receivers; r; r = r->next)
        if (r->src == s) { t.on_program |= r->tally.on_program; t.on_preview |= r->tally.on_preview; }
    return t;
}
static bool tally_changed(sender_t *s) {
    tally_t t = tally_of(s);
    return t.on_program != s->last_tally.on_program || t.on_preview != s->last_tally.on_preview;
}
/* Fills the tally of all connected receivers; true when it differs from the one reported last. */
bool NDIlib_send_get_tally(void *p, tally_t *t, unsigned timeout_ms) {
    sender_t *s = p;
    pthread_mutex_lock(&g_lock);
    WAIT_UNTIL(tally_changed(s), timeout_ms);
    bool changed = tally_changed(s);
    *t = tally_of(s);
    s->last_tally = *t;
    pthread_mutex_unlock(&g_lock);
    return changed;
}

/* ---- receive ---- */
void *NDIlib_recv_create_v3(const recv_create_v3_t *c) {
    if (!c || (!c->source.p_ndi_name && !c->source.p_ip_address)) return NULL;
    receiver_t *r = calloc(1, sizeof(receiver_t));
    r->want_name = dup_str(c->source.p_ndi_name); r->want_url = dup_str(c->source.p_ip_address);
    r->color_format = c->color_format; r->bandwidth = c->bandwidth; r->auto_focus = true; r->fd = -1;
    pthread_mutex_lock(&g_lock);
    r->next = g_receivers; g_receivers = r;
    try_connect(r);
    pthread_mutex_unlock(&g_lock);
    return r;
}
void NDIlib_recv_destroy(void *p) {
    receiver_t *r = p; if (!r) return;
    if (r->fd >= 0) { shutdown(r->fd, SHUT_RDWR); pthread_join(r->thread, NULL); close(r->fd); }
    pthread_mutex_lock(&g_lock);
    for (receiver_t **pp = &g_receivers; *pp; pp = &(*pp)->next) if (*pp == r) { *pp = r->next; break; }
    clear(&r->q);
    pthread_cond_broadcast(&g_cond);
    pthread_mutex_unlock(&g_lock);
    free(r->want_name); free(r->want_url); free(r->rec_file); free(r);
}
int NDIlib_recv_capture_v2(void *p, video_t *v, audio_t *a, meta_t *m, int timeout_ms) {
    receiver_t *r = p;
    pthread_mutex_lock(&g_lock);
    try_connect(r);
    for (;;) {
        WAIT_UNTIL(r->q.head, timeout_ms < 0 ? 0 : timeout_ms);
        item_t *it = pop(&r->q);
        if (!it) { pthread_mutex_unlock(&g_lock); return T_NONE; }
        int type = it->type;
        if (type == T_VIDEO && v) *v = it->v;
        else if (type == T_AUDIO && a) *a = it->a;
        else if (type == T_META && m) *m = it->m;
        else { free_item(it); continue; }
        free(it);
        pthread_mutex_unlock(&g_lock);
        return type;
    }
}
void NDIlib_recv_free_video_v2(void *p, video_t *v) { free(v->p_data); free(v->p_metadata); }
void NDIlib_recv_free_audio_v2(void *p, audio_t *a) { free(a->p_data); }
void NDIlib_recv_free_metadata(void *p, meta_t *m) { free(m->p_data); }
void NDIlib_recv_free_string(void *p, char *s) { free(s); }

bool NDIlib_recv_send_metadata(void *p, const meta_t *m) {
    receiver_t *r = p;
    pthread_mutex_lock(&g_lock);
    bool ok = r->src != NULL || r->fd >= 0;
    item_t *it = meta_item(m->p_data ? m->p_data : "", m->timecode);
    if (r->src) push(&r->src->in, it);
    else { if (ok) ok = send_item(r->fd, it); free_item(it); }
    pthread_mutex_unlock(&g_lock);
    return ok;
}
bool NDIlib_recv_set_tally(void *p, const tally_t *t) {
    receiver_t *r = p;
    pthread_mutex_lock(&g_lock);
    r->tally = *t;
    wire_t w = { T_TALLY }; w.u.t = *t;
    if (r->fd >= 0) send_all(r->fd, &w, sizeof w);
    pthread_cond_broadcast(&g_cond);
    pthread_mutex_unlock(&g_lock);
    return true;
}

static char *recv_capability(receiver_t *r, const char *attr) {
    pthread_mutex_lock(&g_lock);
    try_connect(r);
    char *v = capability(r->src, attr);
    pthread_mutex_unlock(&g_lock);
    return v;
}
static bool recv_capability_on(receiver_t *r, const char *attr) {
    char *v = recv_capability(r, attr); bool on = v && strcmp(v, "true") == 0; free(v); return on;
}
bool NDIlib_recv_ptz_is_supported(void *p) { return recv_capability_on(p, "ptz"); }
bool NDIlib_recv_recording_is_supported(void *p) { return recv_capability_on(p, "recording"); }
char *NDIlib_recv_get_web_control(void *p) { return recv_capability(p, "web_control"); }

/* Applies one PTZ change to the receiver's state and reports the whole state to the sender. */
#define PTZ_CALL(body) \
    receiver_t *r = p; pthread_mutex_lock(&g_lock); \
    bool ok = r->src && capability_on(r->src, "ptz"); \
    if (ok) { char xml[512]; body; \
        snprintf(xml, sizeof xml, "<ptz pan=\"%g\" tilt=\"%g\" zoom=\"%g\" focus=\"%g\" auto_focus=\"%s\" pan_speed=\"%g\" " \
                 "tilt_speed=\"%g\" zoom_speed=\"%g\" focus_speed=\"%g\"/>", r->pan, r->tilt, r->zoom, r->focus, \
                 r->auto_focus ? "true" : "false", r->pan_speed, r->tilt_speed, r->zoom_speed, r->focus_speed); \
        push(&r->src->in, meta_item(xml, now_100ns())); } \
    pthread_mutex_unlock(&g_lock); return ok;

bool NDIlib_recv_ptz_zoom(void *p, float v) { PTZ_CALL(r->zoom = v) }
bool NDIlib_recv_ptz_zoom_speed(void *p, float v) { PTZ_CALL(r->zoom_speed = v) }
bool NDIlib_recv_ptz_pan_tilt(void *p, float pan, float tilt) { PTZ_CALL((r->pan = pan, r->tilt = tilt)) }
bool NDIlib_recv_ptz_pan_tilt_speed(void *p, float pan, float tilt) { PTZ_CALL((r->pan_speed = pan, r->tilt_speed = tilt)) }
bool NDIlib_recv_ptz_auto_focus(void *p) { PTZ_CALL(r->auto_focus = true) }
bool NDIlib_recv_ptz_focus(void *p, float v) { PTZ_CALL((r->focus = v, r->auto_focus = false)) }
bool NDIlib_recv_ptz_focus_speed(void *p, float v) { PTZ_CALL((r->focus_speed = v, r->auto_focus = false)) }

/* Recording keeps its state only; no file is written. */
bool NDIlib_recv_recording_start(void *p, const char *hint) {
    receiver_t *r = p;
    if (!recv_capability_on(r, "recording")) return false;
    pthread_mutex_lock(&g_lock);
    free(r->rec_file);
    if (hint) r->rec_file = strdup(hint);
    else { r->rec_file = malloc(strlen(r->src->short_name) + 5); sprintf(r->rec_file, "%s.rec", r->src->short_name); }
    r->recording = true; r->rec_start = now_100ns();
    pthread_mutex_unlock(&g_lock);
    return true;
}
bool NDIlib_recv_recording_stop(void *p) {
    receiver_t *r = p; bool was = r->recording; r->recording = false; return was;
}
bool NDIlib_recv_recording_is_recording(void *p) { return ((receiver_t *)p)->recording; }
char *NDIlib_recv_recording_get_filename(void *p) {
    receiver_t *r = p;
    pthread_mutex_lock(&g_lock);
    char *f = dup_str(r->rec_file);
    pthread_mutex_unlock(&g_lock);
    return f;
}
bool NDIlib_recv_recording_get_times(void *p, rec_times_t *t) {
    receiver_t *r = p;
    if (!r->recording) return false;
    t->start_time = r->rec_start; t->last_time = now_100ns();
    return true;
}
