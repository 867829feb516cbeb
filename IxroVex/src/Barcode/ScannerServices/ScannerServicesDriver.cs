using System;
using IxroVex.Utility;

namespace IxroVex.Barcode.ScannerServices
{
    /// <summary>
    /// The scanner driver's own settings. A new driver reads them from the device;
    /// ApplySettingChanges writes them back.
    /// </summary>
    public class ScannerServicesDriver
    {
        private const string DEVICE = "SCN1:";
        private const int IOCTL_SCN_GET_SETTINGS = 0x00228004;
        private const int IOCTL_SCN_SET_SETTINGS = 0x00228008;
        private const int SETTINGS_SIZE = 20;

        /// <summary>Show the scan result on screen.</summary>
        public bool ScanResult { get; set; }
        /// <summary>Light the indicator on a scan.</summary>
        public bool ScanIndicator { get; set; }
        /// <summary>How long the result is shown, in milliseconds.</summary>
        public int ScanResultTime { get; set; }
        public bool ScanBeep { get; set; }
        public bool ScanFailedBeep { get; set; }

        public ScannerServicesDriver()
        {
            byte[] settings = new byte[SETTINGS_SIZE];
            Win32.Control(DEVICE, IOCTL_SCN_GET_SETTINGS, null, settings);
            ScanResult = BitConverter.ToInt32(settings, 0) != 0;
            ScanIndicator = BitConverter.ToInt32(settings, 4) != 0;
            ScanResultTime = BitConverter.ToInt32(settings, 8);
            ScanBeep = BitConverter.ToInt32(settings, 12) != 0;
            ScanFailedBeep = BitConverter.ToInt32(settings, 16) != 0;
        }

        public void ApplySettingChanges()
        {
            byte[] settings = new byte[SETTINGS_SIZE];
            int[] values = { ScanResult ? 1 : 0, ScanIndicator ? 1 : 0, ScanResultTime, ScanBeep ? 1 : 0, ScanFailedBeep ? 1 : 0 };
            for (int i = 0; i < values.Length; i++)
                BitConverter.GetBytes(values[i]).CopyTo(settings, i * 4);
            Win32.Control(DEVICE, IOCTL_SCN_SET_SETTINGS, settings, null);
        }
    }
}
