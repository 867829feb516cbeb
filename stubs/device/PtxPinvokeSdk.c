/* Stand-in for the handheld's PtxPinvokeSdk.dll (not the real device): the battery light
 * of the NetbookPro. What it is sent is kept in the file "led" of the working folder. */
#include "device.h"

void LedIndicator(int32_t trigger)
{
    state_set("led", trigger);
    device_log("LedIndicator %d", trigger);
}
