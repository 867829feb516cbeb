/*
 * Answers hardware-presence queries for three fixed peripheral names and counts live instances in
 * a static counter, which each object decrements once through Dispose or its finalizer.
 */
using System;

namespace IxroVex.Peripherals
{
	class PeripheralsDeviceSpecific7525 : Device, IDisposable
	{
		private bool _disposed = false;
		private static int deviceSpecificReferenceCount = 0;

		public PeripheralsDeviceSpecific7525()
		{
			deviceSpecificReferenceCount++;
		}

		/// <summary>
		/// Matching is exact and case-sensitive; any other name, null included, falls through to
		/// false.
		/// </summary>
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
			// Throws for every name, even ones IsHardwarePresent reports present.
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
			if (_disposed == true) return;
			deviceSpecificReferenceCount--;
			_disposed = true;
		}

		~PeripheralsDeviceSpecific7525()
		{
			Dispose(false);
		}
	}
}
