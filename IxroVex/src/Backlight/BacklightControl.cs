/*
 * Reads and sets the display backlight level with one control request per access to the backlight
 * driver, passing the level as a four-byte integer in the machine's byte order.
 */
using System;
using IxroVex.Utility;

namespace IxroVex.Backlight
{
    /// <summary>
    /// Display backlight level (0 to 100) through the backlight driver "BKL1:".
    /// </summary>
    public class BacklightControl
    {
        private const string DEVICE = "BKL1:";
        private const int IOCTL_BKL_GET_LEVEL = 0x00220A04;
        private const int IOCTL_BKL_SET_LEVEL = 0x00220A08;

        public static int DisplayBacklightIntensity
        {
            get
            {
                byte[] level = new byte[4];
                Win32.Control(DEVICE, IOCTL_BKL_GET_LEVEL, null, level);
                return BitConverter.ToInt32(level, 0);
            }
            set
            {
                // The value is sent unchecked, so keeping it within 0 to 100 is left to the caller
                // and the driver.
                Win32.Control(DEVICE, IOCTL_BKL_SET_LEVEL, BitConverter.GetBytes(value), null);
            }
        }
    }
}
