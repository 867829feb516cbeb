/*
 * Reads battery figures from a fresh power status query on every property access, and restarts the
 * handheld through a kernel control call. Each property calls Status, which asks the system to
 * update its figures and throws with the native error if the query fails. Two properties read one
 * after the other may therefore come from different moments.
 */
using System;
using System.Runtime.InteropServices;

namespace IxroVex.Power
{
    /// <summary>
    /// Battery figures and restart of the handheld, through the Windows CE power calls of coredll.dll.
    /// </summary>
    public class PowerManagement : IDisposable
    {
        /// <summary>The battery flags of SYSTEM_POWER_STATUS_EX2.</summary>
        public enum BatteryStatusValues : byte
        {
            BatteryMaximumState = 0x01,
            BatteryLowState = 0x02,
            BatteryCriticalLowState = 0x04,
            BatteryNotPresentState = 0x80,
            BatteryUnknownState = 0xFF,
        }

        /// <summary>
        /// The sequential layout and these field widths set the size and offsets that the native
        /// call fills; Status passes Marshal.SizeOf of this struct as the length.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct SYSTEM_POWER_STATUS_EX2
        {
            public byte ACLineStatus;
            public byte BatteryFlag;
            public byte BatteryLifePercent;
            public byte Reserved1;
            public int BatteryLifeTime;
            public int BatteryFullLifeTime;
            public byte Reserved2;
            public byte BackupBatteryFlag;
            public byte BackupBatteryLifePercent;
            public byte Reserved3;
            public int BackupBatteryLifeTime;
            public int BackupBatteryFullLifeTime;
            public int BatteryVoltage;
            public int BatteryCurrent;
            public int BatteryAverageCurrent;
            public int BatteryAverageInterval;
            public int BatterymAHourConsumed;
            public int BatteryTemperature;
            public int BackupBatteryVoltage;
            public byte BatteryChemistry;
        }

        private const int IOCTL_HAL_REBOOT = 0x0101003C;

        [DllImport("coredll.dll", SetLastError = true)]
        private static extern int GetSystemPowerStatusEx2(ref SYSTEM_POWER_STATUS_EX2 pSystemPowerStatusEx2, int dwLen, bool fUpdate);

        [DllImport("coredll.dll", SetLastError = true)]
        private static extern bool KernelIoControl(int dwIoControlCode, IntPtr lpInBuf, int nInBufSize, IntPtr lpOutBuf, int nOutBufSize, ref int lpBytesReturned);

        private static SYSTEM_POWER_STATUS_EX2 Status()
        {
            SYSTEM_POWER_STATUS_EX2 status = new SYSTEM_POWER_STATUS_EX2();
            // A return of zero means failure; passing true asks for current readings rather than
            // cached ones.
            if (GetSystemPowerStatusEx2(ref status, Marshal.SizeOf(typeof(SYSTEM_POWER_STATUS_EX2)), true) == 0)
                Utility.Win32.ThrowException("Unable to read the power status");
            return status;
        }

        /// <summary>Current drawn from the main battery, in mA (negative while discharging).</summary>
        public static int MainBatteryCurrent
        {
            get { return Status().BatteryCurrent; }
        }

        /// <summary>Main battery charge from 0 to 100; the device's 255 (unknown) gives 0.</summary>
        public static int MainBatteryPercent
        {
            get
            {
                int percent = Status().BatteryLifePercent;
                // Any value over 100 gives 0, not only 255, so callers can't tell an unknown
                // charge from an empty battery.
                return percent > 100 ? 0 : percent;
            }
        }

        public static BatteryStatusValues BackupBatteryStatus
        {
            // The byte is cast as it is, so a combination such as 0x01 | 0x04 comes back as an
            // unnamed enum value.
            get { return (BatteryStatusValues)Status().BackupBatteryFlag; }
        }

        /// <summary>Restarts the handheld.</summary>
        public static void WarmBoot()
        {
            int returned = 0;
            // The result and the returned byte count are ignored, so WarmBoot returns normally
            // whether or not the request was accepted.
            KernelIoControl(IOCTL_HAL_REBOOT, IntPtr.Zero, 0, IntPtr.Zero, 0, ref returned);
        }

        /// <summary>
        /// Nothing is released, because the class holds no state.
        /// </summary>
        public void Dispose()
        {
        }
    }
}
