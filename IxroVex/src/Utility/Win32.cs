using System;
using System.Runtime.InteropServices;

namespace IxroVex.Utility
{
    /// <summary>
    /// The Windows CE file and driver calls of coredll.dll through which the library reaches a
    /// device driver ("I2C1:", "BKL1:", "SCN1:").
    /// </summary>
    public static class Win32
    {
        [Flags]
        public enum ACCESS_RIGHTS : uint
        {
            GENERIC_READ = 0x80000000,
            GENERIC_WRITE = 0x40000000,
        }

        [Flags]
        public enum SHARE_MODE : uint
        {
            FILE_SHARE_READ = 0x00000001,
            FILE_SHARE_WRITE = 0x00000002,
        }

        public enum CREATION_DISPOSITION : uint
        {
            OPEN_EXISTING = 3,
        }

        [Flags]
        public enum FILE_ATTRIBUTE : uint
        {
            FILE_ATTRIBUTE_NORMAL = 0x00000080,
        }

        /// <summary>Security attributes and template are not used on CE: pass null and 0.</summary>
        [DllImport("coredll.dll", EntryPoint = "CreateFileW", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern IntPtr CreateFile(string lpFileName, ACCESS_RIGHTS dwDesiredAccess, SHARE_MODE dwShareMode,
            byte[] lpSecurityAttributes, CREATION_DISPOSITION dwCreationDisposition, FILE_ATTRIBUTE dwFlagsAndAttributes,
            int hTemplateFile);

        [DllImport("coredll.dll", SetLastError = true)]
        public static extern bool DeviceIoControl(IntPtr hDevice, int dwIoControlCode, byte[] lpInBuffer, int nInBufferSize,
            byte[] lpOutBuffer, int nOutBufferSize, ref int lpBytesReturned, byte[] lpOverlapped);

        [DllImport("coredll.dll", SetLastError = true)]
        public static extern bool ReadFile(IntPtr hFile, byte[] lpBuffer, int nNumberOfBytesToRead, ref int lpNumberOfBytesRead,
            byte[] lpOverlapped);

        [DllImport("coredll.dll", SetLastError = true)]
        public static extern bool CloseHandle(IntPtr hObject);

        /// <summary>Throws the last native error of the calling thread, with the given context.</summary>
        public static void ThrowException(string message)
        {
            int error = Marshal.GetLastWin32Error();
            throw new System.ComponentModel.Win32Exception(error, message + " (error " + error + ")");
        }

        /// <summary>Opens a driver by name; a failed open throws.</summary>
        internal static IntPtr OpenDevice(string name)
        {
            IntPtr handle = CreateFile(name, ACCESS_RIGHTS.GENERIC_READ | ACCESS_RIGHTS.GENERIC_WRITE,
                SHARE_MODE.FILE_SHARE_READ | SHARE_MODE.FILE_SHARE_WRITE, null,
                CREATION_DISPOSITION.OPEN_EXISTING, FILE_ATTRIBUTE.FILE_ATTRIBUTE_NORMAL, 0);
            if (handle == IntPtr.Zero || handle == new IntPtr(-1))
                ThrowException("Unable to open " + name);
            return handle;
        }

        /// <summary>Sends one control request to a driver: a buffer in, a buffer out, or both.</summary>
        internal static void Control(string device, int code, byte[] input, byte[] output)
        {
            IntPtr handle = OpenDevice(device);
            try
            {
                int returned = 0;
                if (!DeviceIoControl(handle, code, input, input == null ? 0 : input.Length,
                        output, output == null ? 0 : output.Length, ref returned, null))
                    ThrowException("Device IO Control " + device);
            }
            finally
            {
                CloseHandle(handle);
            }
        }
    }
}
