/* Stand-in for mpr.dll, the Windows network provider router, which this machine lacks.
 * Built into libmpr.so, where Mono finds it for "mpr.dll". It exports only what WNET.vb
 * declares, over the network that the file named by WNET_NETWORK describes, one resource a
 * line: parent<TAB>remote name<TAB>class; providers have an empty parent, and lines without
 * two tabs are skipped. Strings are UTF-8. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ERROR_BAD_NET_NAME 67
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define ERROR_BAD_PROVIDER 1204
#define ERROR_NO_NETWORK 1222

typedef struct {
    int dwScope, dwType, dwDisplayType, dwUsage;
    char *lpLocalName, *lpRemoteName, *lpComment, *lpProvider;
} NETRESOURCE;

typedef struct {
    char *text;               /* the file, its tabs and line ends cut to NULs */
    char **parent, **name;    /* one pair a resource */
    int count;
    const char *under;        /* an enumeration walks the resources under this one */
    int next;
} Network;

static void unload(Network *net) {
    free(net->text);
    free(net->parent);
    free(net->name);
    free(net);
}

static Network *load(void) {
    const char *path = getenv("WNET_NETWORK");
    FILE *f = path ? fopen(path, "rb") : NULL;
    if (!f) return NULL;
    Network *net = calloc(1, sizeof *net);
    fseek(f, 0, SEEK_END);
    long size = ftell(f);
    rewind(f);
    net->text = calloc(size + 1, 1);
    size = fread(net->text, 1, size, f);
    fclose(f);
    net->parent = malloc((size + 1) * sizeof(char *));
    net->name = malloc((size + 1) * sizeof(char *));
    for (char *line = net->text; line < net->text + size;) {
        char *end = line + strcspn(line, "\r\n");
        char *next = end + (*end ? 1 : 0);
        *end = 0;
        char *tab = strchr(line, '\t');
        char *tab2 = tab ? strchr(tab + 1, '\t') : NULL;
        if (tab2) {
            *tab = *tab2 = 0;
            net->parent[net->count] = line;
            net->name[net->count++] = tab + 1;
        }
        line = next;
    }
    return net;
}

static int find(Network *net, const char *name) {
    for (int i = 0; i < net->count; i++)
        if (strcmp(net->name[i], name) == 0) return i;
    return -1;
}

/* The provider that a resource lies under: the top of its chain of parents. */
static const char *provider(Network *net, int i) {
    while (*net->parent[i]) {
        int p = find(net, net->parent[i]);
        if (p < 0) break;
        i = p;
    }
    return *net->parent[i] ? net->parent[i] : net->name[i];
}

/* Writes the records first and their strings after them; returns the bytes it takes. */
static int put(NETRESOURCE *records, int n, const char **remote, const char **prov, int size) {
    int need = n * sizeof(NETRESOURCE);
    for (int i = 0; i < n; i++)
        need += (remote[i] ? strlen(remote[i]) + 1 : 0) + strlen(prov[i]) + 1;
    if (need > size) return need;
    char *s = (char *)(records + n);
    memset(records, 0, n * sizeof(NETRESOURCE));
    for (int i = 0; i < n; i++) {
        if (remote[i]) records[i].lpRemoteName = strcpy(s, remote[i]), s += strlen(s) + 1;
        records[i].lpProvider = strcpy(s, prov[i]), s += strlen(s) + 1;
    }
    return need;
}

int WNetOpenEnum(int scope, int type, int usage, NETRESOURCE *resource, void **handle) {
    Network *net = load();
    if (!net) return ERROR_NO_NETWORK;
    net->under = "";
    if (resource && resource->lpRemoteName && *resource->lpRemoteName) {
        int i = find(net, resource->lpRemoteName);
        if (i < 0) {
            unload(net);
            return ERROR_BAD_NET_NAME;
        }
        net->under = net->name[i];
    }
    *handle = net;
    return 0;
}

int WNetEnumResource(void *handle, int *count, void *buffer, int *size) {
    Network *net = handle;
    const char *remote[net->count + 1], *prov[net->count + 1];
    int n = 0, need = 0;
    for (; net->next < net->count && (*count < 0 || n < *count); net->next++) {
        if (strcmp(net->parent[net->next], net->under) != 0) continue;
        remote[n] = net->name[net->next];
        prov[n] = provider(net, net->next);
        need = put(buffer, n + 1, remote, prov, *size);
        if (need > *size) break;
        n++;
    }
    if (n == 0 && net->next >= net->count) return ERROR_NO_MORE_ITEMS;
    if (n == 0) {
        *size = need;
        return ERROR_MORE_DATA;
    }
    *count = n; /* the last put that fitted left these n in the buffer */
    return 0;
}

int WNetCloseEnum(void *handle) {
    unload(handle);
    return 0;
}

int WNetGetResourceParent(NETRESOURCE *resource, void *buffer, int *size) {
    Network *net = load();
    if (!net) return ERROR_NO_NETWORK;
    int i = resource->lpRemoteName ? find(net, resource->lpRemoteName) : -1;
    int result = i < 0 ? ERROR_BAD_NET_NAME : 0;
    if (i >= 0 && resource->lpProvider && *resource->lpProvider && strcmp(resource->lpProvider, provider(net, i)) != 0)
        result = ERROR_BAD_PROVIDER;
    if (result == 0) {
        const char *remote = *net->parent[i] ? net->parent[i] : NULL, *prov = provider(net, i);
        int need = put(buffer, 1, &remote, &prov, *size);
        if (need > *size) *size = need, result = ERROR_MORE_DATA;
    }
    unload(net);
    return result;
}
