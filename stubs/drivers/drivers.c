/* Stand-in for the three USB test drivers (GNPO cusbcsequencer, PST pstinterface and M-Link),
 * built as libcusbcsequencer.so, libpstinterface.so and libM-Link.so. No handset is on a USB
 * port here, so it exports only the entry points the library calls whose arguments are all
 * numeric (Mono cannot marshal the others' ByRef strings), and answers as a driver with one
 * handset attached: initialise, interface-handle, modem, transport, poll-state and shutdown calls
 * report the success codes their callers expect, and the signal-exception call gives its text. */
#include <stdio.h>
#include <stdlib.h>

/* ---- GNPO: success is 2 from USBInitialize, a handle is 1 ---- */
int USBInitialize(short mode, short window_state) { (void)mode; (void)window_state; return 2; }
int USBShutdown(void) { return 0; }
int USBGetInterfaceHandle(void) { return 1; }
int USBClearInputBuffer(void) { return 0; }

/* ---- PST: success is 1 ---- */
int PSTInitialize(int mode, long long handle) { (void)mode; (void)handle; return 1; }
int PSTShutdown(void) { return 0; }
int PSTSetupModem(int device_id) { (void)device_id; return 1; }
int PSTGetInterfaceNumber(int *interface_number) { *interface_number = 0; return 1; }
int PSTGetUSBTransport(int *transport, int device_id, int *protocol, int device_type)
{
    (void)device_id; (void)device_type;
    *transport = 0;
    *protocol = 0;
    return 0;
}

/* ---- M-Link: success is 0 ---- */
int M_LinkStop(void) { return 0; }
int M_LinkPollState(int timeout, int desired_state) { (void)timeout; (void)desired_state; return 0; }
int M_LinkGetLoggerConfig(void) { return 0; }
int M_LinkResetTCLogTimer(void) { return 0; }
int M_LinkTICommClose(void) { return 0; }
int M_LinkOpenBinHandle(int device_id) { (void)device_id; return 0; }
int M_LinkCloseBinHandle(int device_id) { (void)device_id; return 0; }
int M_LinkGetUSBTransport(int *transport, int *sequence_id, int device_type, int device_id, int *protocol)
{
    (void)device_type;
    *transport = 0;
    *sequence_id = device_id;
    *protocol = 0;
    return 0;
}
/* The text is handed over to the caller, which frees it. No handset signals one here. */
char *M_LinkSigExcep(int error_number)
{
    char *text = malloc(64);
    snprintf(text, 64, "Error %d: no signal exception", error_number);
    return text;
}
int M_LinkGetConfigDescriptor(int device_id, int *descr, int iparm, int itype)
{
    (void)device_id; (void)iparm; (void)itype;
    *descr = 0;
    return 0;
}
