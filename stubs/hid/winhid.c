/*
 * STAND-IN for the Windows HID stack (hid.dll, setupapi.dll, kernel32.dll) with the controller on
 * USB, neither of which can be had here. Built as libhid.so, with libsetupapi.so and libkernel32.so
 * as links to it, so that Mono binds PrmTool's DllImports of the three DLLs to these entries. It
 * shows one HID device, vendor 0x04D8 and product 0xFE61, whose reports are 65 bytes: report ID 0,
 * the frame length, then a Modbus RTU frame. Each output report's frame is sent as Modbus TCP to the
 * controller stand-in on 127.0.0.1, at the port in PRMTOOL_CONTROLLER_PORT, and its answer comes back
 * as the next input report, an RTU frame with its CRC. An unknown path or handle, a bad CRC, or no
 * controller to forward to fails as the Windows call would.
 */
#include <arpa/inet.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <unistd.h>

typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;
typedef struct { int32_t Size; uint16_t VendorID, ProductID, VersionNumber; } HIDD_ATTRIBUTES;
typedef struct {
    int16_t Usage, UsagePage, InputReportByteLength, OutputReportByteLength, FeatureReportByteLength;
    int16_t Reserved[17];
    int16_t Counts[10];
} HIDP_CAPS;
typedef struct { int32_t cbSize; GUID InterfaceClassGuid; int32_t Flags; uintptr_t Reserved; } SP_DEVICE_INTERFACE_DATA;

#define REPORT_LENGTH 65
#define INVALID_HANDLE ((intptr_t)-1)
#define HANDLE_BASE 0x48490000
#define MAX_HANDLES 256

static const GUID HidGuid = {0x4D1E55B2, 0xF16F, 0x11CF, {0x88, 0xCB, 0x00, 0x11, 0x11, 0x00, 0x00, 0x30}};
static const char DevicePath[] = "\\\\?\\hid#vid_04d8&pid_fe61#stand-in#{4d1e55b2-f16f-11cf-88cb-001111000030}";
static int handlesOpened;
static uint8_t inputReport[REPORT_LENGTH];
static int inputReady;
static uint16_t transactionId;
static HIDP_CAPS caps = {1, (int16_t)0xFF00, REPORT_LENGTH, REPORT_LENGTH, 0, {0}, {0}};

static int IsDevice(intptr_t handle)
{
    return handle >= HANDLE_BASE && handle < HANDLE_BASE + handlesOpened;
}

static uint16_t Crc16(const uint8_t *data, int length)
{
    uint16_t crc = 0xFFFF;
    for (int i = 0; i < length; i++) {
        crc ^= data[i];
        for (int bit = 0; bit < 8; bit++)
            crc = (crc & 1) ? (crc >> 1) ^ 0xA001 : crc >> 1;
    }
    return crc;
}

static int ReadAll(int fd, uint8_t *buffer, int length)
{
    for (int count = 0; count < length;) {
        ssize_t n = recv(fd, buffer + count, length - count, 0);
        if (n <= 0)
            return 0;
        count += n;
    }
    return 1;
}

/* Sends unit id and PDU as one Modbus TCP request; fills reply with unit id and reply PDU. */
static int Forward(const uint8_t *unitAndPdu, int length, uint8_t *reply, int *replyLength)
{
    const char *port = getenv("PRMTOOL_CONTROLLER_PORT");
    struct sockaddr_in address = {0};
    struct timeval timeout = {2, 0};
    uint8_t request[7 + 256], header[7];
    int fd, ok = 0;

    if (port == NULL)
        return 0;
    address.sin_family = AF_INET;
    address.sin_port = htons((uint16_t)atoi(port));
    address.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    fd = socket(AF_INET, SOCK_STREAM, 0);
    if (fd < 0)
        return 0;
    setsockopt(fd, SOL_SOCKET, SO_RCVTIMEO, &timeout, sizeof timeout);
    transactionId++;
    request[0] = transactionId >> 8;
    request[1] = transactionId & 0xFF;
    request[2] = request[3] = 0;
    request[4] = length >> 8;
    request[5] = length & 0xFF;
    memcpy(request + 6, unitAndPdu, length);
    if (connect(fd, (struct sockaddr *)&address, sizeof address) == 0
        && send(fd, request, 6 + length, 0) == 6 + length
        && ReadAll(fd, header, 7)) {
        *replyLength = (header[4] << 8 | header[5]);
        reply[0] = header[6];
        ok = *replyLength >= 2 && *replyLength <= 256 && ReadAll(fd, reply + 1, *replyLength - 1);
    }
    close(fd);
    return ok;
}

/* kernel32.dll */

intptr_t CreateFileA(const char *fileName, uint32_t access, int32_t shareMode, void *security,
                     int32_t disposition, int32_t flags, void *templateFile)
{
    if (fileName == NULL || strcmp(fileName, DevicePath) != 0 || handlesOpened == MAX_HANDLES)
        return INVALID_HANDLE;
    return HANDLE_BASE + handlesOpened++;
}

/* setupapi.dll */

void *SetupDiGetClassDevsA(const GUID *classGuid, void *enumerator, void *parent, int32_t flags)
{
    static int hidSet, emptySet;
    return memcmp(classGuid, &HidGuid, sizeof(GUID)) == 0 ? (void *)&hidSet : (void *)&emptySet;
}

int32_t SetupDiEnumDeviceInterfaces(void *set, void *deviceInfo, const GUID *classGuid, int32_t index,
                                    SP_DEVICE_INTERFACE_DATA *data)
{
    if (memcmp(classGuid, &HidGuid, sizeof(GUID)) != 0 || index != 0)
        return 0;
    data->InterfaceClassGuid = HidGuid;
    data->Flags = 1;
    data->Reserved = 0;
    return 1;
}

/* The detail data holds cbSize, then the path; a null or short buffer only gets the size. */
int32_t SetupDiGetDeviceInterfaceDetailA(void *set, SP_DEVICE_INTERFACE_DATA *data, uint8_t *detail,
                                         int32_t detailSize, int32_t *requiredSize, void *deviceInfo)
{
    int32_t size = 4 + sizeof DevicePath;
    if (requiredSize != NULL)
        *requiredSize = size;
    if (detail == NULL || detailSize < size)
        return 0;
    memcpy(detail + 4, DevicePath, sizeof DevicePath);
    return 1;
}

int32_t SetupDiDestroyDeviceInfoList(void *set)
{
    return set != NULL;
}

/* hid.dll */

void HidD_GetHidGuid(GUID *guid)
{
    *guid = HidGuid;
}

uint8_t HidD_GetAttributes(intptr_t handle, HIDD_ATTRIBUTES *attributes)
{
    if (!IsDevice(handle))
        return 0;
    attributes->VendorID = 0x04D8;
    attributes->ProductID = 0xFE61;
    attributes->VersionNumber = 1;
    return 1;
}

uint8_t HidD_FlushQueue(intptr_t handle)
{
    if (!IsDevice(handle))
        return 0;
    inputReady = 0;
    return 1;
}

uint8_t HidD_GetNumInputBuffers(intptr_t handle, int32_t *numberBuffers)
{
    if (!IsDevice(handle))
        return 0;
    *numberBuffers = 1;
    return 1;
}

uint8_t HidD_GetPreparsedData(intptr_t handle, void **preparsedData)
{
    if (!IsDevice(handle))
        return 0;
    *preparsedData = &caps;
    return 1;
}

uint8_t HidD_FreePreparsedData(void *preparsedData)
{
    return preparsedData == &caps;
}

int32_t HidP_GetCaps(void *preparsedData, HIDP_CAPS *capabilities)
{
    if (preparsedData != &caps)
        return (int32_t)0xC0110001; /* HIDP_STATUS_INVALID_PREPARSED_DATA */
    *capabilities = caps;
    return 0x00110000; /* HIDP_STATUS_SUCCESS */
}

/* Index 1 holds the RTU frame's length and index 2 on the frame, its CRC last. */
uint8_t HidD_SetOutputReport(intptr_t handle, const uint8_t *report, int32_t length)
{
    uint8_t reply[256];
    int frameLength = report[1], replyLength;
    uint16_t crc;

    if (!IsDevice(handle) || length != REPORT_LENGTH || frameLength < 4 || frameLength > length - 2)
        return 0;
    inputReady = 0;
    crc = Crc16(report + 2, frameLength - 2);
    if (report[frameLength] != (crc & 0xFF) || report[frameLength + 1] != (crc >> 8))
        return 1; /* taken by the device, which drops a frame with a bad CRC */
    if (!Forward(report + 2, frameLength - 2, reply, &replyLength) || replyLength + 4 > REPORT_LENGTH)
        return 0;
    memset(inputReport, 0, sizeof inputReport);
    inputReport[1] = replyLength + 2;
    memcpy(inputReport + 2, reply, replyLength);
    crc = Crc16(reply, replyLength);
    inputReport[2 + replyLength] = crc & 0xFF;
    inputReport[3 + replyLength] = crc >> 8;
    inputReady = 1;
    return 1;
}

uint8_t HidD_GetInputReport(intptr_t handle, uint8_t *report, int32_t length)
{
    if (!IsDevice(handle) || !inputReady || length < REPORT_LENGTH)
        return 0;
    memcpy(report, inputReport, REPORT_LENGTH);
    inputReady = 0;
    return 1;
}
