/*
 * Drives a two-colour indicator LED by writing a four-byte mask to the "I2C1:" device with
 * DeviceIoControl code 0x803. The constructor opens the handle and SetLED turns a change of colour
 * index into mask writes. Disposal writes "unlit" and closes the handle, after which every public
 * member throws ObjectDisposedException.
 */
using System;
using IxroVex.Utility;

namespace IxroVex.Indicators
{
    internal class RealLed753x : Hardware, IDisposable
    {
        /// <summary>
        /// Device control handle for the I2C device
        /// </summary>
        private IntPtr _I2C = IntPtr.Zero;
        /// <summary>
        /// Lets a second Dispose, or the finalizer after an explicit Dispose, return without
        /// touching the closed handle.
        /// </summary>
        private bool _disposed;

        public RealLed753x(int ledNumber)
        {
            _disposed = false;

            _I2C = Win32.CreateFile("I2C1:", 
                Win32.ACCESS_RIGHTS.GENERIC_READ | Win32.ACCESS_RIGHTS.GENERIC_WRITE,
                Win32.SHARE_MODE.FILE_SHARE_READ | Win32.SHARE_MODE.FILE_SHARE_WRITE,
                null,
                Win32.CREATION_DISPOSITION.OPEN_EXISTING, 
                Win32.FILE_ATTRIBUTE.FILE_ATTRIBUTE_NORMAL,
                0);

            // A null handle and -1 (INVALID_HANDLE_VALUE) both mean the device did not open.
            if (_I2C == IntPtr.Zero || _I2C == new IntPtr(-1))
                Win32.ThrowException("Unable to obtain handle to Docking Station");
        }

        public int ComponentCount()
        {
            if (_disposed) throw new ObjectDisposedException("RealLed");
            return 2;
        }

        public string[] AvailableColours()
        {
            if (_disposed) throw new ObjectDisposedException("RealLed");
            return new string[] { "unlit", "red", "green", "yellow" };
        }


        public string DefaultOnColour()
        {
            if (_disposed) throw new ObjectDisposedException("RealLed");
            return "green";
        }

        public void SetLED(int from, int to)
        {
            if (_disposed) throw new ObjectDisposedException("RealLed");
            // One write is sent for each bit that differs between the old and new index, and each
            // write uses the colour of to: 0 to 2 gives 0b10 and one 0xa1 write, 1 to 2 gives 0b11
            // and two writes, and equal indices give none.
            int differences = from ^ to;
            int ledMask = 0xa0;
            while (differences != 0)
            {
                if ((differences & 1) != 0)
                {
                    // An index outside 0..3 throws IndexOutOfRangeException, and "unlit" matches
                    // no case, so the mask stays at 0xa0.
                    string ledColour = AvailableColours()[to];
                    switch (ledColour)
                    {
                        case "red": ledMask |=  0x02; break;
                        case "green": ledMask |= 0x01; break;
                        case "yellow": ledMask |= 0x03; break;
                    }

                    byte[] buf = BitConverter.GetBytes(ledMask);
                    int bytesReturned = 0;

                    if (!Win32.DeviceIoControl(_I2C, 0x00000803, buf, buf.Length, null, 0, ref bytesReturned, null))
                        Win32.ThrowException("Device IO Control");                    
                }
                differences >>= 1;
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
        }

        private void Dispose(bool calledExplicitly)
        {
            if (_disposed) return;
            try
            {
                SetLED(3, 0);
            }
            catch (Exception)
            {
                // The finalizer must not throw.
                if (calledExplicitly) throw;
            }
            finally
            {
                // Runs even when switching off fails, so the handle is closed and the object
                // marked disposed before an explicit caller gets the exception.
                Win32.CloseHandle(_I2C);
                _disposed = true;
            }
        }

        #endregion

        #region destructor
        ~RealLed753x()
        {
            Dispose(false);
        }
        #endregion

    }
}
