/*
 * Answers hardware-presence queries against a fixed list of three names, and keeps a static count,
 * shared by all instances of this class, raised on construction and lowered once on disposal or
 * finalization.
 */
using System;

namespace IxroVex.Peripherals
{
	class PeripheralsDeviceSpecific8525 : Device, IDisposable
	{
		private bool _disposed = false;
		private static int deviceSpecificReferenceCount = 0;

		public PeripheralsDeviceSpecific8525()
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
			// Throws regardless of name or state value, so callers get no power control here.
			throw new ArgumentException("The specified hardware is not present or cannot be controlled.");
		}

		public void Dispose()
		{
			Dispose(true);
		}

		private void Dispose(bool calledExplicitly)
		{
			if (_disposed == true) return;
			deviceSpecificReferenceCount--;
			_disposed = true;
		}

		~PeripheralsDeviceSpecific8525()
		{
			Dispose(false);
		}
	}
}
