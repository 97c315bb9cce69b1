/* Stand-in for ANT_DLL.dll, the driver of the ANT USB radio stick: it replays scale packets from a capture file.
 *
 * ANT_Init succeeds only when the environment variable ANT_CAPTURE names a readable capture file.
 * Capture file: plain text, one received packet per line, 9 hex bytes separated by blanks:
 *   byte 0   the channel byte as the stick hands it over: channel number (bits 0-4), burst
 *            sequence number (bits 5-6) and the last-packet flag (bit 7), e.g. 00, 20, 40, 60, A0;
 *   bytes 1-8 the packet's 8 data bytes.
 * Blank lines and text after '#' are ignored. Any other line makes ANT_Init fail.
 * When a channel is opened, a thread copies each packet of that channel, in file order and
 * 5 ms apart (ANT_CAPTURE_GAP_MS), into the channel's receive buffer and calls the channel
 * event function with EVENT_RX_BURST_PACKET. Every command answers through the response function
 * with MESG_RESPONSE_EVENT_ID: buffer = channel, command's message ID, result code.
 */
#include <ctype.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

typedef unsigned char UCHAR;
typedef int (*ANT_CALLBACK)(UCHAR ucChannel, UCHAR ucCode);

#define MAX_CHANNELS 8
#define PACKET_SIZE 9
#define ANT_CAPTURE_GAP_MS 5

#define MESG_RESPONSE_EVENT_ID 0x40
#define MESG_UNASSIGN_CHANNEL_ID 0x41
#define MESG_ASSIGN_CHANNEL_ID 0x42
#define MESG_CHANNEL_MESG_PERIOD_ID 0x43
#define MESG_CHANNEL_SEARCH_TIMEOUT_ID 0x44
#define MESG_CHANNEL_RADIO_FREQ_ID 0x45
#define MESG_RADIO_TX_POWER_ID 0x47
#define MESG_OPEN_CHANNEL_ID 0x4B
#define MESG_CLOSE_CHANNEL_ID 0x4C
#define MESG_CHANNEL_ID_ID 0x51
#define RESPONSE_NO_ERROR 0x00
#define CHANNEL_IN_WRONG_STATE 0x15
#define EVENT_CHANNEL_CLOSED 0x07
#define EVENT_RX_BURST_PACKET 0x9C

enum { UNASSIGNED, ASSIGNED, OPEN };

static struct {
    int state;
    ANT_CALLBACK event_func;
    UCHAR *rx_buffer;
    pthread_t thread;
    volatile int stop;
    int has_thread;
} channels[MAX_CHANNELS];

static int initialized;
static ANT_CALLBACK response_func;
static UCHAR *response_buffer;
static UCHAR (*packets)[PACKET_SIZE];
static int packet_count;

/* Answers a command through the response function; returns 1 when the command succeeded. */
static int respond(UCHAR channel, UCHAR message_id, UCHAR code)
{
    if (response_func && response_buffer) {
        response_buffer[0] = channel;
        response_buffer[1] = message_id;
        response_buffer[2] = code;
        response_func(channel, MESG_RESPONSE_EVENT_ID);
    }
    return code == RESPONSE_NO_ERROR;
}

/* A channel command: needs an initialized stick, a valid channel and, if given, a channel state. */
static int channel_command(UCHAR channel, UCHAR message_id, int needed_state)
{
    if (!initialized || channel >= MAX_CHANNELS) return 0;
    if (needed_state >= 0 && channels[channel].state != needed_state)
        return respond(channel, message_id, CHANNEL_IN_WRONG_STATE);
    return respond(channel, message_id, RESPONSE_NO_ERROR);
}

static int parse_line(const char *line, UCHAR *packet)
{
    int count = 0;
    unsigned int value;
    int used;

    while (sscanf(line, " %2x%n", &value, &used) == 1) {
        if (count == PACKET_SIZE) return -1;
        packet[count++] = (UCHAR)value;
        line += used;
    }
    while (isspace((unsigned char)*line)) line++;
    if (*line != '\0') return -1;
    return count == 0 ? 0 : (count == PACKET_SIZE ? 1 : -1);
}

static int load_capture(const char *path)
{
    FILE *file = fopen(path, "r");
    char line[512];
    UCHAR packet[PACKET_SIZE];
    int capacity = 0, line_number = 0, result;

    if (!file) return 0;
    packet_count = 0;
    while (fgets(line, sizeof line, file)) {
        char *comment = strchr(line, '#');
        line_number++;
        if (comment) *comment = '\0';
        result = parse_line(line, packet);
        if (result < 0) {
            fprintf(stderr, "ANT_DLL stand-in: %s line %d is not 9 hex bytes\n", path, line_number);
            fclose(file);
            return 0;
        }
        if (result == 0) continue;
        if (packet_count == capacity) {
            capacity = capacity ? capacity * 2 : 64;
            packets = realloc(packets, (size_t)capacity * PACKET_SIZE);
        }
        memcpy(packets[packet_count++], packet, PACKET_SIZE);
    }
    fclose(file);
    return 1;
}

/* The radio: hands the channel's packets over one at a time, as the stick does for a burst. */
static void *replay(void *arg)
{
    UCHAR channel = (UCHAR)(size_t)arg;
    int i;

    for (i = 0; i < packet_count && !channels[channel].stop; i++) {
        if ((packets[i][0] & 0x1F) != channel) continue;
        usleep(ANT_CAPTURE_GAP_MS * 1000);
        if (channels[channel].stop) break;
        memcpy(channels[channel].rx_buffer, packets[i], PACKET_SIZE);
        channels[channel].event_func(channel, EVENT_RX_BURST_PACKET);
    }
    return NULL;
}

static void stop_replay(UCHAR channel)
{
    if (channels[channel].has_thread) {
        channels[channel].stop = 1;
        pthread_join(channels[channel].thread, NULL);
        channels[channel].has_thread = 0;
    }
}

int ANT_GetDeviceUSBPID(int pusPID) { (void)pusPID; return 0; }

int ANT_Init(UCHAR ucUSBDeviceNum, int usBaudrate)
{
    const char *path = getenv("ANT_CAPTURE");
    (void)usBaudrate;
    if (initialized || ucUSBDeviceNum != 0 || !path || !load_capture(path)) return 0;
    memset(channels, 0, sizeof channels);
    initialized = 1;
    return 1;
}

void ANT_Close(void)
{
    UCHAR channel;
    for (channel = 0; channel < MAX_CHANNELS; channel++) stop_replay(channel);
    memset(channels, 0, sizeof channels);
    response_func = NULL;
    response_buffer = NULL;
    free(packets);
    packets = NULL;
    packet_count = 0;
    initialized = 0;
}

void ANT_AssignResponseFunction(ANT_CALLBACK pfResponse, UCHAR *pucResponseBuffer)
{
    response_func = pfResponse;
    response_buffer = pucResponseBuffer;
}

void ANT_AssignChannelEventFunction(UCHAR ucANTChannel, ANT_CALLBACK pfChannelEvent, UCHAR *pucRxBuffer)
{
    if (ucANTChannel >= MAX_CHANNELS) return;
    channels[ucANTChannel].event_func = pfChannelEvent;
    channels[ucANTChannel].rx_buffer = pucRxBuffer;
}

int ANT_AssignChannel(UCHAR ucANTChannel, UCHAR ucChanType, UCHAR ucNetNumber)
{
    (void)ucChanType; (void)ucNetNumber;
    if (!channel_command(ucANTChannel, MESG_ASSIGN_CHANNEL_ID, UNASSIGNED)) return 0;
    channels[ucANTChannel].state = ASSIGNED;
    return 1;
}

int ANT_UnAssignChannel(UCHAR ucANTChannel)
{
    if (!channel_command(ucANTChannel, MESG_UNASSIGN_CHANNEL_ID, ASSIGNED)) return 0;
    channels[ucANTChannel].state = UNASSIGNED;
    return 1;
}

int ANT_SetChannelId(UCHAR ucANTChannel, int usDeviceNumber, UCHAR ucDeviceType, UCHAR ucManufactureID)
{
    (void)usDeviceNumber; (void)ucDeviceType; (void)ucManufactureID;
    return channel_command(ucANTChannel, MESG_CHANNEL_ID_ID, ASSIGNED);
}

int ANT_SetChannelPeriod(UCHAR ucANTChannel, int usMesgPeriod)
{
    (void)usMesgPeriod;
    return channel_command(ucANTChannel, MESG_CHANNEL_MESG_PERIOD_ID, ASSIGNED);
}

int ANT_SetChannelSearchTimeout(UCHAR ucANTChannel, UCHAR ucSearchTimeout)
{
    (void)ucSearchTimeout;
    return channel_command(ucANTChannel, MESG_CHANNEL_SEARCH_TIMEOUT_ID, -1);
}

int ANT_SetChannelRFFreq(UCHAR ucANTChannel, UCHAR ucRFFreq)
{
    (void)ucRFFreq;
    return channel_command(ucANTChannel, MESG_CHANNEL_RADIO_FREQ_ID, -1);
}

int ANT_SetTransmitPower(UCHAR ucTransmitPower)
{
    if (!initialized) return 0;
    (void)ucTransmitPower;
    return respond(0, MESG_RADIO_TX_POWER_ID, RESPONSE_NO_ERROR);
}

int ANT_OpenChannel(UCHAR ucANTChannel)
{
    if (!channel_command(ucANTChannel, MESG_OPEN_CHANNEL_ID, ASSIGNED)) return 0;
    channels[ucANTChannel].state = OPEN;
    channels[ucANTChannel].stop = 0;
    if (channels[ucANTChannel].event_func && channels[ucANTChannel].rx_buffer &&
        pthread_create(&channels[ucANTChannel].thread, NULL, replay, (void *)(size_t)ucANTChannel) == 0)
        channels[ucANTChannel].has_thread = 1;
    return 1;
}

int ANT_CloseChannel(UCHAR ucANTChannel)
{
    if (!initialized || ucANTChannel >= MAX_CHANNELS) return 0;
    stop_replay(ucANTChannel);
    if (!channel_command(ucANTChannel, MESG_CLOSE_CHANNEL_ID, OPEN)) return 0;
    channels[ucANTChannel].state = ASSIGNED;
    if (channels[ucANTChannel].event_func && channels[ucANTChannel].rx_buffer) {
        channels[ucANTChannel].rx_buffer[0] = ucANTChannel;
        channels[ucANTChannel].event_func(ucANTChannel, EVENT_CHANNEL_CLOSED);
    }
    return 1;
}

/* Not used by the reader: they only report whether the stick is there. */
int ANT_SetNetworkKey(UCHAR ucNetNumber, int pucKey) { (void)ucNetNumber; (void)pucKey; return initialized; }
int ANT_ResetSystem(void) { return initialized; }
int ANT_RequestMessage(UCHAR ucANTChannel, UCHAR ucMessageID) { (void)ucANTChannel; (void)ucMessageID; return initialized; }
int ANT_SendBroadcastData(UCHAR ucANTChannel, int pucData) { (void)ucANTChannel; (void)pucData; return initialized; }
int ANT_SendAcknowledgedData(UCHAR ucANTChannel, int pucData) { (void)ucANTChannel; (void)pucData; return initialized; }
int ANT_SendBurstTransferPacket(UCHAR ucANTChannelSeq, int pucData) { (void)ucANTChannelSeq; (void)pucData; return initialized; }
int ANT_SendBurstTransfer(UCHAR ucANTChannelSeq, int pucData, int usNumDataPackets) { (void)ucANTChannelSeq; (void)pucData; (void)usNumDataPackets; return initialized; }
int ANT_SetAGCConfig(UCHAR ucANTChannel, UCHAR ucAGCConfig) { (void)ucANTChannel; (void)ucAGCConfig; return initialized; }
