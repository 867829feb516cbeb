/*
 * Routes peripheral power requests by name to one Device implementation, which is chosen from the
 * handheld's OEM string. The exceptions are the two PCMCIA slot names. When the model reports a
 * slot present, that slot is read and switched through the NetbookPro class's static socket calls,
 * whatever the model. The Device is built lazily once and held in a static field shared by all
 * instances and the static methods. Dispose releases it, and the next request then picks it again.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace IxroVex.Peripherals
{
    /// <summary>
    /// Peripheral power of the handheld. Hands each request on to the class of the model that the
    /// device reports, and powers the card slots that the model reports present but leaves to others.
    /// Power states: 1 on, 0 off.
    /// </summary>
    public class Peripherals : IDisposable
    {
        private const int SPI_GETOEMINFO = 258;

        [DllImport("coredll.dll", EntryPoint = "SystemParametersInfoW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool SystemParametersInfo(int uiAction, int uiParam, StringBuilder pvParam, int fWinIni);

        private static Device _device;
        private static readonly object _lock = new object();

        public Peripherals()
        {
            GetDevice();
        }

        /// <summary>The device's OEM string, such as "Model 7525".</summary>
        private static string ModelName()
        {
            StringBuilder oem = new StringBuilder(128);
            // The capacity is passed as the buffer size in characters; a failed call throws with
            // the native error.
            if (!SystemParametersInfo(SPI_GETOEMINFO, oem.Capacity, oem, 0))
                Utility.Win32.ThrowException("Unable to read the device model");
            return oem.ToString();
        }

        private static Device GetDevice()
        {
            lock (_lock)
            {
                if (_device == null)
                {
                    string model = ModelName();
                    // Order matters: the NetbookPro test comes first and ignores case, the other
                    // tests are case-sensitive substring checks, and a string matching none gets
                    // the 7525 class. For example, "Model 8525" picks the 8525 class and "Model
                    // 7535" the 753x class.
                    if (model.IndexOf("NetbookPro", StringComparison.OrdinalIgnoreCase) >= 0)
                        _device = new PeripheralsDeviceSpecificNetbookPro();
                    else if (model.Contains("8525"))
                        _device = new PeripheralsDeviceSpecific8525();
                    else if (model.Contains("753"))
                        _device = new PeripheralsDeviceSpecific753x();
                    else
                        _device = new PeripheralsDeviceSpecific7525();
                }
                return _device;
            }
        }

        /// <summary>The socket of a card slot: "PCMCIA Slot0" is socket 0, "PCMCIA Slot1" socket 1.</summary>
        private static bool IsSlot(string name, out PeripheralsDeviceSpecificNetbookPro.socketType socket)
        {
            // The socket is picked before the name is checked, so any name but "PCMCIA Slot1" maps
            // to the CF socket; this only matters when the method returns true.
            socket = name == "PCMCIA Slot1" ? PeripheralsDeviceSpecificNetbookPro.socketType.socketType_PCMCIA
                                            : PeripheralsDeviceSpecificNetbookPro.socketType.socketType_CF;
            // A slot the model does not report present goes to the model's class like any other
            // name.
            return (name == "PCMCIA Slot0" || name == "PCMCIA Slot1") && GetDevice().IsHardwarePresent(name);
        }

        public static int GetPowerState(string name)
        {
            PeripheralsDeviceSpecificNetbookPro.socketType socket;
            if (!IsSlot(name, out socket))
                return GetDevice().GetDevicePower(name);
            bool on = false;
            if (!PeripheralsDeviceSpecificNetbookPro.Socket_GetPower(socket, ref on))
                Utility.Win32.ThrowException("Unable to read the power of " + name);
            return on ? 1 : 0;
        }

        public static bool SetPowerState(string name, int ps)
        {
            PeripheralsDeviceSpecificNetbookPro.socketType socket;
            if (!IsSlot(name, out socket))
                return GetDevice().SetDevicePower(name, ps);
            // Any state other than 1 switches a slot off, whereas other names pass the state to
            // the model's class unchanged.
            return PeripheralsDeviceSpecificNetbookPro.Socket_SetPower(socket, ps == 1);
        }

        public void Dispose()
        {
            lock (_lock)
            {
                // Clearing the field under the lock makes the next request build a new Device; a
                // Device that isn't disposable is simply dropped.
                IDisposable device = _device as IDisposable;
                _device = null;
                if (device != null) device.Dispose();
            }
        }
    }
}
