/* Stand-in for the handheld's DorrafenPinvokeSdk.dll (not the real device): peripheral power.
 * Each socket's power is kept in the file "power.socket<n>" of the working folder (1 on, 0 off;
 * on when absent), the other peripherals' in "power.<name>". */
#include "device.h"

int32_t Socket_SetPower(int32_t socket, int32_t on)
{
    char name[32];
    snprintf(name, sizeof name, "power.socket%d", socket);
    state_set(name, on ? 1 : 0);
    device_log("Socket_SetPower %d %d", socket, on ? 1 : 0);
    return 1;
}

int32_t Socket_GetPower(int32_t socket, int32_t *on)
{
    char name[32];
    snprintf(name, sizeof name, "power.socket%d", socket);
    *on = state_get(name, 1);
    return 1;
}

static void set_power(const char *what, int32_t on)
{
    char name[32];
    snprintf(name, sizeof name, "power.%s", what);
    state_set(name, on ? 1 : 0);
    device_log("SetPower %s %d", what, on ? 1 : 0);
}

void PconCmd_SetMmcPowerNetbookPro(int32_t on) { set_power("mmc", on); }
void PconCmd_SetVmodemPowerNetbookPro(int32_t on) { set_power("vmodem", on); }
void PconCmd_SetUsbHostPowerNetbookPro(int32_t on) { set_power("usb", on); }
void PconCmd_SetSerialPowerNetbookPro(int32_t on) { set_power("serial", on); }
