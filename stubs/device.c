/*
 * Stand-in for the Windows CE device that RDT.exe and RemoteDeviceTools were written for.
 * It is not the device: it gives the project's Declare and DllImport calls (coredll.dll,
 * iphlpapi.dll, wzcsapi.dll, aygshell.dll) plain working functions under Mono on Linux.
 * The device's state is plain files under $DEVICE_DIR (unset: ./device), read on every call:
 *   Registry/HKCU/<key>/<value>          registry values (REG_DWORD in decimal, REG_SZ as UTF-8)
 *   <characteristic>/.../<parm>          what DMProcessConfigXML reads and writes
 *   Adapters/<name>/                     network adapters (Description, MAC, Type, IpAddress,
 *                                        Dhcp, and for wireless BSSID, AccessPoints)
 *   RAS/<entry>/                         active RAS connections (DeviceName, DeviceType, State)
 * A share \\server\share is the folder /server/share. Built into libcoredll.so; the other
 * library names are links to it (see build.sh).
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <unistd.h>

#define PATHLEN 4096

/* ---------- files ---------- */

static const char *device_dir(void) {
    const char *d = getenv("DEVICE_DIR");
    return (d && *d) ? d : "device";
}

static int is_dir(const char *p) {
    struct stat st;
    return stat(p, &st) == 0 && S_ISDIR(st.st_mode);
}

/* The whole file in new memory with a terminating zero; NULL when it is missing. */
static char *read_file(const char *p, long *len) {
    FILE *f = fopen(p, "rb");
    if (!f) return NULL;
    long n = 0, cap = 256;
    char *buf = malloc(cap);
    size_t got;
    while ((got = fread(buf + n, 1, cap - n - 1, f)) > 0) {
        n += got;
        if (n + 1 >= cap) buf = realloc(buf, cap *= 2);
    }
    fclose(f);
    buf[n] = 0;
    if (len) *len = n;
    return buf;
}

/* A value file's text without its trailing line break. */
static char *read_value(const char *dir, const char *name) {
    char p[PATHLEN];
    snprintf(p, sizeof p, "%s/%s", dir, name);
    char *s = read_file(p, NULL);
    if (s) s[strcspn(s, "\r\n")] = 0;
    return s;
}

static int read_int(const char *dir, const char *name, int dflt) {
    char *s = read_value(dir, name);
    int v = s ? atoi(s) : dflt;
    free(s);
    return v;
}

static void make_dirs(const char *p) {
    char tmp[PATHLEN];
    snprintf(tmp, sizeof tmp, "%s", p);
    for (char *c = tmp + 1; *c; c++)
        if (*c == '/') { *c = 0; mkdir(tmp, 0777); *c = '/'; }
    mkdir(tmp, 0777);
}

static int write_file(const char *dir, const char *name, const void *data, long len) {
    char p[PATHLEN];
    make_dirs(dir);
    snprintf(p, sizeof p, "%s/%s", dir, name);
    FILE *f = fopen(p, "wb");
    if (!f) return 5;
    fwrite(data, 1, len, f);
    fclose(f);
    return 0;
}

static void remove_tree(const char *p) {
    DIR *d = opendir(p);
    if (!d) { unlink(p); return; }
    struct dirent *e;
    char sub[PATHLEN];
    while ((e = readdir(d)))
        if (strcmp(e->d_name, ".") && strcmp(e->d_name, "..")) {
            snprintf(sub, sizeof sub, "%s/%s", p, e->d_name);
            remove_tree(sub);
        }
    closedir(d);
    rmdir(p);
}

static int only_dirs(const struct dirent *e) {
    return e->d_type == DT_DIR && e->d_name[0] != '.';
}

/* The subfolders of dir in name order; the caller frees them. */
static int list_dirs(const char *dir, struct dirent ***list) {
    int n = scandir(dir, list, only_dirs, alphasort);
    if (n < 0) { *list = NULL; n = 0; }
    return n;
}

static void free_list(struct dirent **list, int n) {
    for (int i = 0; i < n; i++) free(list[i]);
    free(list);
}

/* A device path with backslashes as a path below base. */
static void join_path(char *out, const char *base, const char *rel) {
    snprintf(out, PATHLEN, "%s/%s", base, rel);
    for (char *c = out; *c; c++)
        if (*c == '\\') *c = '/';
}

/* ---------- UTF-16 ---------- */

static int u16len(const uint16_t *s) {
    int n = 0;
    while (s[n]) n++;
    return n;
}

static char *u16_to_utf8(const uint16_t *s, int n) {
    char *out = malloc(n * 3 + 1), *o = out;
    for (int i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n) c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) *o++ = c;
        else if (c < 0x800) { *o++ = 0xC0 | c >> 6; *o++ = 0x80 | (c & 63); }
        else if (c < 0x10000) { *o++ = 0xE0 | c >> 12; *o++ = 0x80 | (c >> 6 & 63); *o++ = 0x80 | (c & 63); }
        else { *o++ = 0xF0 | c >> 18; *o++ = 0x80 | (c >> 12 & 63); *o++ = 0x80 | (c >> 6 & 63); *o++ = 0x80 | (c & 63); }
    }
    *o = 0;
    return out;
}

/* Writes s as UTF-16 into out (room for max units, zero included); returns the units written. */
static int utf8_to_u16(const char *s, uint16_t *out, int max) {
    const unsigned char *p = (const unsigned char *)s;
    int n = 0;
    while (*p && n < max - 1) {
        uint32_t c = *p++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= 0x3F >> more;
        while (more-- && (*p & 0xC0) == 0x80) c = c << 6 | (*p++ & 63);
        if (c >= 0x10000) {
            if (n + 2 > max - 1) break;
            c -= 0x10000; out[n++] = 0xD800 + (c >> 10); out[n++] = 0xDC00 + (c & 0x3FF); }
        else out[n++] = c;
    }
    out[n] = 0;
    return n;
}

/* ---------- memory: the device is 32-bit, so its blocks lie below 2 GiB ---------- */

void *LocalAlloc(int flags, int bytes) {
    (void)flags;
    size_t total = 16 + (size_t)(bytes < 0 ? 0 : bytes) + 2;
    char *p = mmap(NULL, total, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    if (p == MAP_FAILED) return NULL;
    *(size_t *)p = total;
    return p + 16;
}

void *LocalFree(void *mem) {
    if (mem) munmap((char *)mem - 16, *(size_t *)((char *)mem - 16));
    return NULL;
}

static void *alloc_copy(const void *data, int len) {
    void *p = LocalAlloc(0x40, len);
    memcpy(p, data, len);
    return p;
}

/* ---------- command line ---------- */

uint16_t *GetCommandLine(void) {
    static uint16_t line[8192];
    char *args = NULL, tail[8192] = "";
    long len = 0;
    args = read_file("/proc/self/cmdline", &len);
    int after_exe = 0;
    for (char *a = args; a && a < args + len; a += strlen(a) + 1) {
        size_t n = strlen(a);
        if (after_exe) {
            if (*tail) strncat(tail, " ", sizeof tail - strlen(tail) - 1);
            strncat(tail, a, sizeof tail - strlen(tail) - 1);
        } else if (n >= 4 && strcasecmp(a + n - 4, ".exe") == 0) {
            after_exe = 1;
        }
    }
    free(args);
    utf8_to_u16(tail, line, 8192);
    return line;
}

/* ---------- registry ---------- */

#define HKEY_CURRENT_USER ((int)0x80000001)
static char *reg_keys[64];

int RegOpenKeyEx(int hKey, const char *subKey, int options, int sam, int *result) {
    (void)options; (void)sam;
    if (hKey != HKEY_CURRENT_USER) return 6;
    char base[PATHLEN], p[PATHLEN];
    snprintf(base, sizeof base, "%s/Registry/HKCU", device_dir());
    while (*subKey == '\\') subKey++;
    join_path(p, base, subKey);
    if (!is_dir(p)) return 2;
    for (int i = 0; i < 64; i++)
        if (!reg_keys[i]) { reg_keys[i] = strdup(p); *result = i + 1; return 0; }
    return 8;
}

int RegSetValueEx(int hKey, const char *name, int reserved, int type, const uint8_t *data, int size) {
    (void)reserved;
    if (hKey < 1 || hKey > 64 || !reg_keys[hKey - 1]) return 6;
    char text[32];
    if (type == 4) {
        uint32_t v;
        memcpy(&v, data, 4);
        snprintf(text, sizeof text, "%u", v);
        return write_file(reg_keys[hKey - 1], name, text, strlen(text));
    }
    if (type != 1) return 87;
    int units = size / 2;
    uint16_t *s = calloc(units + 1, 2);
    memcpy(s, data, units * 2);
    char *utf8 = u16_to_utf8(s, u16len(s));
    int r = write_file(reg_keys[hKey - 1], name, utf8, strlen(utf8));
    free(utf8);
    free(s);
    return r;
}

int RegCloseKey(int hKey) {
    if (hKey < 1 || hKey > 64 || !reg_keys[hKey - 1]) return 6;
    free(reg_keys[hKey - 1]);
    reg_keys[hKey - 1] = NULL;
    return 0;
}

/* ---------- DMProcessConfigXML: a small XML tree of the wap-provisioningdoc ---------- */

typedef struct Node {
    char *tag;
    char *names[8], *values[8];
    int nattr;
    struct Node *first, *next;
} Node;

static const char *attr(Node *n, const char *name) {
    for (int i = 0; i < n->nattr; i++)
        if (!strcmp(n->names[i], name)) return n->values[i];
    return NULL;
}

static void set_attr(Node *n, const char *name, const char *value) {
    for (int i = 0; i < n->nattr; i++)
        if (!strcmp(n->names[i], name)) { free(n->values[i]); n->values[i] = strdup(value); return; }
    if (n->nattr < 8) { n->names[n->nattr] = strdup(name); n->values[n->nattr++] = strdup(value); }
}

static void set_tag(Node *n, const char *tag) {
    free(n->tag);
    n->tag = strdup(tag);
}

static void free_node(Node *n) {
    while (n) {
        Node *next = n->next;
        free_node(n->first);
        for (int i = 0; i < n->nattr; i++) { free(n->names[i]); free(n->values[i]); }
        free(n->tag);
        free(n);
        n = next;
    }
}

static char *unescape(const char *s, size_t len) {
    static const char *ent[][2] = {{"&amp;", "&"}, {"&lt;", "<"}, {"&gt;", ">"}, {"&quot;", "\""}, {"&apos;", "'"}};
    char *out = malloc(len + 1), *o = out;
    for (size_t i = 0; i < len;) {
        int done = 0;
        for (int e = 0; e < 5 && s[i] == '&'; e++) {
            size_t el = strlen(ent[e][0]);
            if (i + el <= len && !strncmp(s + i, ent[e][0], el)) { *o++ = ent[e][1][0]; i += el; done = 1; break; }
        }
        if (!done) *o++ = s[i++];
    }
    *o = 0;
    return out;
}

static void skip_space(const char **p) {
    while (isspace((unsigned char)**p)) (*p)++;
}

/* Parses one element at *p; NULL where the text is no well-formed element. */
static Node *parse_element(const char **p) {
    skip_space(p);
    while (!strncmp(*p, "<?", 2) || !strncmp(*p, "<!--", 4)) {
        const char *end = strstr(*p, (*p)[1] == '?' ? "?>" : "-->");
        if (!end) return NULL;
        *p = end + ((*p)[1] == '?' ? 2 : 3);
        skip_space(p);
    }
    if (**p != '<' || (*p)[1] == '/') return NULL;
    (*p)++;
    size_t len = strcspn(*p, " \t\r\n/>");
    if (!len) return NULL;
    Node *n = calloc(1, sizeof *n);
    n->tag = strndup(*p, len);
    *p += len;
    for (;;) {
        skip_space(p);
        if (!strncmp(*p, "/>", 2)) { *p += 2; return n; }
        if (**p == '>') break;
        size_t nl = strcspn(*p, " \t\r\n=/>");
        const char *name = *p;
        *p += nl;
        skip_space(p);
        if (!nl || **p != '=') { free_node(n); return NULL; }
        (*p)++;
        skip_space(p);
        char quote = **p;
        const char *end = (quote == '"' || quote == '\'') ? strchr(*p + 1, quote) : NULL;
        if (!end) { free_node(n); return NULL; }
        if (n->nattr < 8) {
            n->names[n->nattr] = strndup(name, nl);
            n->values[n->nattr++] = unescape(*p + 1, end - *p - 1);
        }
        *p = end + 1;
    }
    (*p)++;
    Node **tail = &n->first;
    for (;;) {
        while (**p && **p != '<') (*p)++;
        if (!**p) { free_node(n); return NULL; }
        if ((*p)[1] == '/') {
            *p += 2;
            size_t cl = strlen(n->tag);
            if (strncmp(*p, n->tag, cl) || (*p)[cl] != '>') { free_node(n); return NULL; }
            *p += cl + 1;
            return n;
        }
        Node *child = parse_element(p);
        if (!child) { free_node(n); return NULL; }
        *tail = child;
        tail = &child->next;
    }
}

typedef struct { char *s; size_t len, cap; } Buf;

static void put(Buf *b, const char *s) {
    size_t n = strlen(s);
    if (b->len + n + 1 > b->cap) {
        b->cap = (b->len + n + 1) * 2;
        b->s = realloc(b->s, b->cap);
    }
    memcpy(b->s + b->len, s, n + 1);
    b->len += n;
}

static void put_escaped(Buf *b, const char *s) {
    char c[2] = {0, 0};
    for (; *s; s++) {
        switch (*s) {
        case '&': put(b, "&amp;"); break;
        case '<': put(b, "&lt;"); break;
        case '>': put(b, "&gt;"); break;
        case '"': put(b, "&quot;"); break;
        case '\'': put(b, "&apos;"); break;
        default: c[0] = *s; put(b, c);
        }
    }
}

static void serialize(Buf *b, Node *n) {
    put(b, "<");
    put(b, n->tag);
    for (int i = 0; i < n->nattr; i++) {
        put(b, " ");
        put(b, n->names[i]);
        put(b, "=\"");
        put_escaped(b, n->values[i]);
        put(b, "\"");
    }
    if (!n->first) { put(b, " />"); return; }
    put(b, ">");
    for (Node *c = n->first; c; c = c->next) serialize(b, c);
    put(b, "</");
    put(b, n->tag);
    put(b, ">");
}

/* Carries out each child of parent against the folder dir and turns it into its answer. */
static void process(Node *parent, const char *dir) {
    char p[PATHLEN];
    for (Node *n = parent->first; n; n = n->next) {
        const char *type = attr(n, "type"), *name = attr(n, "name");
        if (!strcmp(n->tag, "characteristic") && type) {
            join_path(p, dir, type);
            if (n->first) process(n, p);
            else if (!is_dir(p)) set_tag(n, "nocharacteristic");
        } else if (!strcmp(n->tag, "nocharacteristic") && type) {
            join_path(p, dir, type);
            remove_tree(p);
        } else if (!strcmp(n->tag, "parm") && name) {
            const char *value = attr(n, "value");
            write_file(dir, name, value ? value : "", value ? strlen(value) : 0);
        } else if (!strcmp(n->tag, "parm-query") && name) {
            char *value = read_value(dir, name);
            set_tag(n, value ? "parm" : "noparm");
            if (value) set_attr(n, "value", value);
            free(value);
        } else if (!strcmp(n->tag, "characteristic-query") && type) {
            join_path(p, dir, type);
            set_tag(n, "characteristic");
            char *keep = strdup(type);
            for (int i = 0; i < n->nattr; i++) { free(n->names[i]); free(n->values[i]); }
            n->nattr = 0;
            set_attr(n, "type", keep);
            free(keep);
            struct dirent **list;
            int count = list_dirs(p, &list);
            Node **tail = &n->first;
            for (int i = 0; i < count; i++) {
                Node *c = calloc(1, sizeof *c);
                c->tag = strdup("characteristic");
                set_attr(c, "type", list[i]->d_name);
                *tail = c;
                tail = &c->next;
            }
            free_list(list, count);
        }
    }
}

int DMProcessConfigXML(const uint16_t *xmlIn, int flags, uint16_t **xmlOut) {
    (void)flags;
    if (!xmlIn) return 87;
    char *text = u16_to_utf8(xmlIn, u16len(xmlIn));
    const char *p = text;
    Node *doc = parse_element(&p);
    free(text);
    if (!doc || strcmp(doc->tag, "wap-provisioningdoc")) { free_node(doc); return (int)0x80004005; }
    process(doc, device_dir());
    Buf b = {0};
    serialize(&b, doc);
    free_node(doc);
    int max = b.len + 1;
    uint16_t *out = LocalAlloc(0x40, max * 2);
    utf8_to_u16(b.s, out, max);
    free(b.s);
    if (xmlOut) *xmlOut = out;
    return 0;
}

/* ---------- shares ---------- */

typedef struct {
    int scope, type, displayType, usage;
    uint16_t *localName, *remoteName, *comment, *provider;
} NETRESOURCE;

int WNetAddConnection3(void *owner, NETRESOURCE *res, const char *password, const char *user, int flags) {
    (void)owner; (void)password; (void)user; (void)flags;
    if (!res || !res->remoteName) return 87;
    char *unc = u16_to_utf8(res->remoteName, u16len(res->remoteName)), p[PATHLEN], server[PATHLEN];
    const char *rel = unc;
    while (*rel == '\\') rel++;
    join_path(p, "", rel);
    free(unc);
    snprintf(server, sizeof server, "%s", p);
    char *cut = strchr(server + 1, '/');
    if (cut) *cut = 0;
    /* \\server\IPC$ stands for the server itself: the folder that holds IPC$. */
    size_t n = strlen(p);
    int ipc = n > 5 && !strcmp(p + n - 5, "/IPC$");
    if (ipc) p[n - 5] = 0;
    if (is_dir(p)) return 0;
    return is_dir(server) ? 67 : 53;
}

/* ---------- adapters ---------- */

static void adapter_dir(char *out, const char *name) {
    snprintf(out, PATHLEN, "%s/Adapters/%s", device_dir(), name);
}

static void parse_mac(const char *text, uint8_t *mac) {
    unsigned b[6] = {0};
    if (text) sscanf(text, "%x:%x:%x:%x:%x:%x", &b[0], &b[1], &b[2], &b[3], &b[4], &b[5]);
    for (int i = 0; i < 6; i++) mac[i] = b[i];
}

int SetDevicePower(const char *device, int flags, int state) {
    (void)flags;
    const char *name = device ? strrchr(device, '\\') : NULL;
    char dir[PATHLEN], text[16];
    if (!name || !name[1]) return 87;
    adapter_dir(dir, name + 1);
    if (!is_dir(dir)) return 87;
    snprintf(text, sizeof text, "%d", state);
    return write_file(dir, "Power", text, strlen(text));
}

int GetAdaptersInfo(uint8_t *buffer, int *size) {
    static uint8_t *strings;
    char base[PATHLEN], dir[PATHLEN];
    snprintf(base, sizeof base, "%s/Adapters", device_dir());
    struct dirent **list;
    int count = list_dirs(base, &list), shown = 0;
    /* The positions of the adapters that are not switched off (Power 4). */
    int *on = malloc(sizeof(int) * (count ? count : 1));
    for (int i = 0; i < count; i++) {
        adapter_dir(dir, list[i]->d_name);
        if (read_int(dir, "Power", 0) != 4) on[shown++] = i;
    }
    if (!shown || !buffer || *size < shown * 640) {
        if (shown) *size = shown * 640;
        free(on);
        free_list(list, count);
        return shown ? 111 : 232;
    }
    if (!strings) strings = LocalAlloc(0, 65536);
    memset(buffer, 0, shown * 640);
    for (int n = 0; n < shown; n++) {
        int i = on[n];
        uint8_t *rec = buffer + n * 640;
        adapter_dir(dir, list[i]->d_name);
        int index = i + 1;
        memcpy(rec + 4, &index, 4);
        strncpy((char *)rec + 8, list[i]->d_name, 259);
        char *text = read_value(dir, "Description");
        if (text) strncpy((char *)rec + 268, text, 131);
        free(text);
        int addrLen = 6, type = read_int(dir, "Type", 6), dhcp = read_int(dir, "Dhcp", 0);
        memcpy(rec + 400, &addrLen, 4);
        text = read_value(dir, "MAC");
        parse_mac(text, rec + 404);
        free(text);
        memcpy(rec + 412, &index, 4);
        memcpy(rec + 416, &type, 4);
        memcpy(rec + 420, &dhcp, 4);
        text = read_value(dir, "IpAddress");
        if (text && i < 1600) {
            /* An IP_ADDR_STRING of the device: a 4-byte next pointer, then the address text. */
            uint8_t *ip = strings + i * 40;
            memset(ip, 0, 40);
            strncpy((char *)ip + 4, text, 15);
            uint32_t low = (uint32_t)(uintptr_t)ip;
            memcpy(rec + 424, &low, 4);
        }
        free(text);
    }
    free(on);
    free_list(list, count);
    *size = shown * 640;
    return 0;
}

/* ---------- wireless ---------- */

typedef struct {
    uint16_t *wszGuid, *wszDescr;
    int ulMediaState, ulMediaType, ulPhysicalMediaType, nInfraMode, nAuthMode, nWepStatus;
    uint32_t dwCtlFlags, dwCapabilities;
    int cb_rdSSID; uint8_t *ptr_rdSSID;
    int cb_rdBSSID; uint8_t *ptr_rdBSSID;
    int cb_rdBSSIDList; uint8_t *ptr_rdBSSIDList;
    int cb_rdStSSIDList; uint8_t *ptr_rdStSSIDList;
    int cb_rdCtrlData; uint8_t *ptr_rdCtrlData;
    int bInitialized;
} INTF_ENTRY;

#define INTF_PREFLIST 0x00040000u
#define INTF_BSSID 0x02000000u
#define INTF_BSSIDLIST 0x04000000u

/* The adapter's folder where it is wireless (has a BSSID file), else 0. */
static int wireless_dir(INTF_ENTRY *e, char *dir) {
    if (!e || !e->wszGuid) return 0;
    char *name = u16_to_utf8(e->wszGuid, u16len(e->wszGuid)), p[PATHLEN];
    adapter_dir(dir, name);
    free(name);
    snprintf(p, sizeof p, "%s/BSSID", dir);
    return access(p, F_OK) == 0;
}

int WZCQueryInterface(const char *server, uint32_t flags, INTF_ENTRY *e, uint32_t *outFlags) {
    (void)server;
    char dir[PATHLEN];
    if (!wireless_dir(e, dir)) return 2;
    uint32_t done = 0;
    if (flags & INTF_BSSID) {
        uint8_t mac[6];
        char *text = read_value(dir, "BSSID");
        parse_mac(text, mac);
        free(text);
        e->ptr_rdBSSID = alloc_copy(mac, 6);
        e->cb_rdBSSID = 6;
        done |= INTF_BSSID;
    }
    if (flags & INTF_BSSIDLIST) {
        char p[PATHLEN];
        snprintf(p, sizeof p, "%s/AccessPoints", dir);
        char *all = read_file(p, NULL);
        int lines = 1, count = 0;
        for (char *c = all; c && *c; c++) lines += *c == '\n';
        uint8_t *list = LocalAlloc(0x40, 8 + lines * 180);
        /* One WZC_WLAN_CONFIG a non-empty line: its size, the SSID and infrastructure mode. */
        for (char *ssid = all ? strtok(all, "\r\n") : NULL; ssid; ssid = strtok(NULL, "\r\n")) {
            uint8_t *cfg = list + 8 + count++ * 180;
            int ssidLen = strlen(ssid) > 32 ? 32 : strlen(ssid), size = 180, infra = 1;
            memcpy(cfg, &size, 4);
            memcpy(cfg + 16, &ssidLen, 4);
            memcpy(cfg + 20, ssid, ssidLen);
            memcpy(cfg + 96, &infra, 4);
        }
        memcpy(list, &count, 4);
        int len = 8 + count * 180;
        free(all);
        e->ptr_rdBSSIDList = list;
        e->cb_rdBSSIDList = len;
        done |= INTF_BSSIDLIST;
    }
    if (flags & INTF_PREFLIST) {
        char p[PATHLEN];
        long len = 0;
        snprintf(p, sizeof p, "%s/PreferredList", dir);
        char *data = read_file(p, &len);
        e->ptr_rdStSSIDList = data && len ? alloc_copy(data, len) : NULL;
        e->cb_rdStSSIDList = data ? len : 0;
        free(data);
        done |= INTF_PREFLIST;
    }
    if (outFlags) *outFlags = done;
    return 0;
}

int WZCSetInterface(const char *server, uint32_t flags, INTF_ENTRY *e, void *outFlags) {
    (void)server; (void)outFlags;
    char dir[PATHLEN];
    if (!wireless_dir(e, dir)) return 2;
    if ((flags & INTF_PREFLIST) && e->ptr_rdStSSIDList)
        return write_file(dir, "PreferredList", e->ptr_rdStSSIDList, e->cb_rdStSSIDList);
    return 0;
}

int WZCDeleteIntfObj(INTF_ENTRY *e) {
    (void)e;
    return 0;
}

/* ---------- RAS ---------- */

int RasEnumConnections(uint8_t *buffer, int *size, int *connections) {
    char base[PATHLEN];
    snprintf(base, sizeof base, "%s/RAS", device_dir());
    struct dirent **list;
    int count = list_dirs(base, &list);
    if (!buffer || *size < count * 52) { *size = count * 52; free_list(list, count); return 603; }
    memset(buffer, 0, count * 52);
    for (int i = 0; i < count; i++) {
        uint8_t *rec = buffer + i * 52;
        int recSize = 52, handle = i + 1;
        memcpy(rec, &recSize, 4);
        memcpy(rec + 4, &handle, 4);
        uint16_t name[21];
        utf8_to_u16(list[i]->d_name, name, 21);
        memcpy(rec + 8, name, 2 * u16len(name));
    }
    free_list(list, count);
    *size = count * 52;
    *connections = count;
    return 0;
}

int RasGetConnectStatus(int handle, uint8_t *status) {
    char base[PATHLEN], dir[PATHLEN];
    snprintf(base, sizeof base, "%s/RAS", device_dir());
    struct dirent **list;
    int count = list_dirs(base, &list);
    if (handle < 1 || handle > count || !status) { free_list(list, count); return 6; }
    snprintf(dir, sizeof dir, "%s/%s", base, list[handle - 1]->d_name);
    free_list(list, count);
    int state = read_int(dir, "State", 0);
    memcpy(status + 4, &state, 4);
    uint16_t text[129];
    char *value = read_value(dir, "DeviceType");
    utf8_to_u16(value ? value : "", text, 17);
    memcpy(status + 12, text, 34);
    free(value);
    value = read_value(dir, "DeviceName");
    utf8_to_u16(value ? value : "", text, 129);
    memcpy(status + 46, text, 258);
    free(value);
    return 0;
}
