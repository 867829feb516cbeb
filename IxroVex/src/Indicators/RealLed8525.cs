/*
 * Controls a two-colour LED through the "I2C1:" device, writing a four-byte mask with
 * DeviceIoControl code 0x803 for every colour change. The handle is opened in the constructor,
 * used by SetLED and closed on disposal after the LED is set to "unlit". Any public member called
 * afterwards throws ObjectDisposedException.
 */
using System;
using IxroVex.Utility;

namespace IxroVex.Indicators
{
    internal class RealLed8525 : Hardware, IDisposable
    {
        // device handle for the I2C device
        private IntPtr _I2C = IntPtr.Zero;

        /// <summary>
        /// Guards every member against the closed handle and makes later Dispose or finalizer calls
        /// do nothing.
        /// </summary>
        private bool _disposed;

        public RealLed8525(int ledNumber)
        {
            _disposed = false;
            _I2C = Win32.CreateFile("I2C1:", 
                Win32.ACCESS_RIGHTS.GENERIC_READ | Win32.ACCESS_RIGHTS.GENERIC_WRITE,
                Win32.SHARE_MODE.FILE_SHARE_READ | Win32.SHARE_MODE.FILE_SHARE_WRITE,
                null, 
                Win32.CREATION_DISPOSITION.OPEN_EXISTING,
                Win32.FILE_ATTRIBUTE.FILE_ATTRIBUTE_NORMAL,
                0);
            // Either a null handle or -1 (INVALID_HANDLE_VALUE) is treated as a failed open.
            if (_I2C == IntPtr.Zero || _I2C == new IntPtr(-1))
                Win32.ThrowException("Unable to obtain handle for LED control");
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
            // from ^ to marks the bits that change, and the loop sends one identical mask per set
            // bit: 0 to 1 gives 0b01 and one 0xa2 write, while 2 to 3 gives 0b01 and one 0xa3
            // write.
            int differences = from ^ to;
            int ledMask = 0xa0;
            while (differences != 0)
            {
                if ((differences & 1) != 0)
                {
                    // to must lie in 0..3 or the lookup throws IndexOutOfRangeException, and
                    // "unlit" adds no bits to 0xa0.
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
                // Turns the LED off, and because both bits of 3 differ from 0, two "unlit" writes
                // go out.
                SetLED(3, 0);
            }
            catch (Exception)
            {
                // The finalizer must not throw.
                if (calledExplicitly) throw;
            }
            finally
            {
                // Closes the handle and sets the flag even if SetLED threw, so a failure on the
                // finalizer path is swallowed without leaving the handle open.
                Win32.CloseHandle(_I2C);
                _disposed = true;
            }
        }

        #endregion

        #region destructor
        ~RealLed8525()
        {
            Dispose(false);
        }
        #endregion
    }
}
