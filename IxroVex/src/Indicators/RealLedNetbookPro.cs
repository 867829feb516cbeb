/*
 * Drives a single red indicator through the native LedIndicator export of PtxPinvokeSdk.dll,
 * passing the colour index straight through as the trigger. No handle is held, so disposal only
 * switches the LED off and marks the object disposed.
 */
using System;
using System.Runtime.InteropServices;
using IxroVex.Utility;

namespace IxroVex.Indicators
{
    internal class RealLedNetbookPro : Hardware, IDisposable
    {
        private bool _disposed;
        /// <summary>
        /// Illuminate the battery indicator
        /// </summary>
        /// <param name="trigger">0:LED off, 1:LED red</param>
        [DllImport("PtxPinvokeSdk.dll", EntryPoint = "LedIndicator", SetLastError = true)]
        public static extern void LedIndicator(Int32 trigger);

        public RealLedNetbookPro(int ledNumber) 
        {
            _disposed = false;
        }

        public int ComponentCount()
        {
            if (_disposed) throw new ObjectDisposedException("RealLed");
            return 1;
        }

        public string[] AvailableColours()
        {
            if (_disposed) throw new ObjectDisposedException("RealLed");
            return new string[] { "unlit", "red" };
        }

        public string DefaultOnColour()
        {
            if (_disposed) throw new ObjectDisposedException("RealLed");
            return "red";
        }

        public void SetLED(int from, int to)
        {
            if (_disposed) throw new ObjectDisposedException("RealLed");
            // An unchanged index makes no native call.
            if (from == to) return;

            // The lookup's only effect is a range check: a to outside 0..1 throws
            // IndexOutOfRangeException before LedIndicator is reached.
            string ledColour = AvailableColours()[to];
            LedIndicator(to);
        }

        #region IDisposable Members
        public void Dispose()
        {
            Dispose(true);
        }

        private void Dispose(bool calledExplicitly)
        {
            if (_disposed) return;
            // Sends trigger 0 to turn the LED off, and an exception here leaves _disposed false.
            SetLED(1, 0);
            _disposed = true;
        }

        #endregion

        #region destructor
        ~RealLedNetbookPro()
        {
            Dispose(false);
        }
        #endregion

    }
}
