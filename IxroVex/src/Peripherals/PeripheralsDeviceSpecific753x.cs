/*
 * Reports three fixed peripheral names as present, rejects every power query or change, and tracks
 * how many instances of this class exist through a shared static count.
 */
using System;

namespace IxroVex.Peripherals
{
	class PeripheralsDeviceSpecific753x : Device, IDisposable
	{
		private bool _disposed = false;
		private static int deviceSpecificReferenceCount = 0;

		public PeripheralsDeviceSpecific753x()
		{
			deviceSpecificReferenceCount++;
		}

		public bool IsHardwarePresent(string Hardware)
		{
			switch (Hardware)
			{
				case "PCMCIA Slot0":
				case "PCMCIA Slot1":
				case "SD-MMC":
					return true;
			}

			return false;
		}

		public int GetDevicePower(string Hardware)
		{
			throw new ArgumentException("The specified hardware is not present or cannot be controlled.");
		}

		public bool SetDevicePower(string Hardware, int ps)
		{
			throw new ArgumentException("The specified hardware is not present or cannot be controlled.");
		}

		public void Dispose()
		{
			Dispose(true);
		}

		private void Dispose(bool calledExplicitly)
		{
			// The guard keeps the count from dropping twice when Dispose runs and the finalizer
			// later calls this again.
			if (_disposed == true) return;
			deviceSpecificReferenceCount--;
			_disposed = true;
		}

		~PeripheralsDeviceSpecific753x()
		{
			Dispose(false);
		}
	}
}
