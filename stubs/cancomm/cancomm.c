/* Stand-in for the CAN board and its driver cancomm.dll, which can't be had here.  It keeps a
 * simulated bus in memory: the objects of each node, read at QD_InitBoard from the text file that
 * the environment variable CANCOMM_NODES names, one object a line, "node index subindex text" with
 * index and subindex in hex (for example "3 1008 0 Motor").  A node is on the bus when a line names
 * it; writes live in memory for the process.  Only the functions that QdCan calls are here, with
 * the signatures of src/CanComm.vb.  Built as libcancomm.so for cancomm.dll and, for Sleep, as
 * libkernel32.so for kernel32. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define R_ABORT 4
#define R_NO_NODE 5
#define NO_OBJECT 0x06020000u
#define MAX_OBJECTS 256
#define MAX_DATA 256

struct object {
    int node;
    unsigned int index, subindex;
    unsigned short len;
    unsigned char data[MAX_DATA];
};

static struct object bus[MAX_OBJECTS];
static int objects = 0;

static struct object *find(int node, unsigned int index, unsigned int subindex)
{
    for (int i = 0; i < objects; i++)
        if (bus[i].node == node && bus[i].index == index && bus[i].subindex == subindex)
            return &bus[i];
    return NULL;
}

static int on_bus(int node)
{
    for (int i = 0; i < objects; i++)
        if (bus[i].node == node)
            return 1;
    return 0;
}

static struct object *add(int node, unsigned int index, unsigned int subindex)
{
    struct object *o = find(node, index, subindex);
    if (o == NULL && objects < MAX_OBJECTS) {
        o = &bus[objects++];
        o->node = node;
        o->index = index;
        o->subindex = subindex;
    }
    return o;
}

short QD_InitBoard(unsigned short *boardhdl, unsigned short board_type, unsigned short base_address,
                   unsigned char irq_num, unsigned char o_download)
{
    const char *name = getenv("CANCOMM_NODES");
    FILE *f = name ? fopen(name, "r") : NULL;
    char line[512];
    objects = 0;
    while (f && fgets(line, sizeof line, f)) {
        int node, used;
        unsigned int index, subindex;
        if (sscanf(line, "%d %x %x %n", &node, &index, &subindex, &used) < 3)
            continue;
        struct object *o = add(node, index, subindex);
        if (o == NULL)
            break;
        size_t len = strcspn(line + used, "\r\n");
        o->len = len < MAX_DATA ? len : MAX_DATA;
        memcpy(o->data, line + used, o->len);
    }
    if (f)
        fclose(f);
    *boardhdl = 1;
    return 0;
}

short QD_InitInterface(unsigned short boardhdl, unsigned char baudtable, unsigned char baudrate)
{
    return 0;
}

short QD_AddNode(unsigned short boardhdl, unsigned char node_no, unsigned short profil,
                 unsigned short dev_type, unsigned short guardtime, unsigned short lifetime)
{
    return 0;
}

short QD_SearchNode(unsigned short boardhdl, unsigned char node_no)
{
    return on_bus(node_no) ? 0 : R_NO_NODE;
}

short QD_SetOperational(unsigned short boardhdl, unsigned char node_no)
{
    return on_bus(node_no) ? 0 : R_NO_NODE;
}

short QD_SetPreOperational(unsigned short boardhdl, unsigned char node_no)
{
    return on_bus(node_no) ? 0 : R_NO_NODE;
}

/* The abort code goes into the 4 confirm bytes, little-endian, as QdCan reads them. */
static void confirm(unsigned char *p_cnfdata, unsigned int code)
{
    for (int i = 0; i < 4; i++)
        p_cnfdata[i] = (code >> (8 * i)) & 0xFF;
}

short QD_WriteSDO(unsigned short boardhdl, int node_no, unsigned char sdo_no, unsigned short idx,
                  unsigned short subidx, unsigned short txlen, const unsigned char *p_txdata,
                  unsigned char *p_cnfdata)
{
    if (!on_bus(node_no))
        return R_NO_NODE;
    struct object *o = add(node_no, idx, subidx);
    if (o == NULL)
        return R_ABORT;
    o->len = txlen < MAX_DATA ? txlen : MAX_DATA;
    memcpy(o->data, p_txdata, o->len);
    confirm(p_cnfdata, 0);
    return 0;
}

short QD_ReadSDO(unsigned short boardhdl, unsigned char node_no, unsigned char sdo_no,
                 unsigned short idx, unsigned short subidx, unsigned short *p_rxlen,
                 unsigned char *p_rxdat, unsigned char *p_cnfdata)
{
    if (!on_bus(node_no))
        return R_NO_NODE;
    struct object *o = find(node_no, idx, subidx);
    *p_rxlen = 0;
    if (o == NULL) {
        confirm(p_cnfdata, NO_OBJECT);
        return R_ABORT;
    }
    memcpy(p_rxdat, o->data, o->len);
    *p_rxlen = o->len;
    confirm(p_cnfdata, 0);
    return 0;
}

/* Mono's own signals wake a sleeping thread early, so the rest of the time is slept again. */
void Sleep(int milliseconds)
{
    struct timespec left = { milliseconds / 1000, (milliseconds % 1000) * 1000000L };
    while (nanosleep(&left, &left) != 0)
        ;
}
