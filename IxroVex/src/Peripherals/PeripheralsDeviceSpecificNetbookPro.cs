using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace IxroVex.Peripherals
{
	#region DorraFenPinvokeSdk
	internal class PeripheralsDeviceSpecificNetbookPro : Device, IDisposable
	{
		private bool _disposed = false;

		static int deviceSpecificReferenceCount = 0;

		#region socketType enumeration
		public enum socketType : int
		{
			/// <summary>
			/// These values are passed to the native Socket_ calls and must match the numbering the
			/// native library expects.
			/// </summary>
			socketType_CF = 0,
			socketType_PCMCIA = 1,
		}
		#endregion

		#region Pconnect Pinvoke Delarations

		[DllImport("DorrafenPinvokeSdk.dll", EntryPoint = "Socket_SetPower", SetLastError = true)]
		internal static extern bool Socket_SetPower(socketType Socket, bool PowerState);

		[DllImport("DorrafenPinvokeSdk.dll", EntryPoint = "Socket_GetPower", SetLastError = true)]
		internal static extern bool Socket_GetPower(socketType aSocket, ref bool aPowerState);

		[DllImport("DorrafenPinvokeSdk.dll", EntryPoint = "PconCmd_SetMmcPowerNetbookPro", SetLastError = true)]
		internal static extern void PconCmd_SetMmcPower(bool aPowerState);

		[DllImport("DorrafenPinvokeSdk.dll", EntryPoint = "PconCmd_SetVmodemPowerNetbookPro", SetLastError = true)]
		internal static extern void PconCmd_SetVmodemPower(bool aPowerState);

		[DllImport("DorrafenPinvokeSdk.dll", EntryPoint = "PconCmd_SetUsbHostPowerNetbookPro", SetLastError = true)]
		internal static extern void PconCmd_SetUsbHostPower(bool aPowerState);

		[DllImport("DorrafenPinvokeSdk.dll", EntryPoint = "PconCmd_SetSerialPowerNetbookPro", SetLastError = true)]
		internal static extern void PconCmd_SetSerialPower(bool aState);
		#endregion


		#region Power management extensions

		/// <summary>
		/// Sets the power state of the VModem
		/// </summary>
		/// <param name="ps">Power state can be Off/On</param>
		public bool SetVModemPowerState(int ps)
		{
			// Only 1 means on; any other value, including 0, -1 or 2, switches the hardware off.
			bool powerState = ps == 1;
			PconCmd_SetVmodemPower(powerState);
			// The native call returns nothing, so this always reports true and cannot signal a
			// failure.
			return true;
		}

		/// <summary>
		/// Querying Vmodem power status is not supported as yet. 
		/// If you want to know if Vmodem is present or not use the IsHardwarePresent()
		/// </summary>
		/// <returns>-1. Not supported</returns>
		public int GetVModemPowerState() { return -1; }

		/// <summary>
		/// Sets the power state of the USB Host
		/// </summary>
		/// <param name="ps">Power state can be Off/On</param>
		public bool SetUsbHostPowerState(int ps)
		{
			bool powerState = ps == 1;
			PconCmd_SetUsbHostPower(powerState);
			return true;
		}

		/// <summary>
		/// Querying USB host power status is not supported as yet. 
		/// If you want to know if USB host is present or not use the IsHardwarePresent()
		/// </summary>
		/// <returns>-1. Not supported</returns>
		public int GetUsbHostPowerState() { return -1; }

		/// <summary>
		/// Sets the power state of the Serial Port
		/// </summary>
		/// <param name="ps">Power state can be Off/On</param>
		public bool SetSerialPortPowerState(int ps)
		{
			bool powerState = ps == 1;
			PconCmd_SetSerialPower(powerState);
			return true;
		}

		/// <summary>
		/// Querying Serial Port power status is not supported as yet. 
		/// If you want to know if Serial Port is present or not use the IsHardwarePresent()
		/// </summary>
		/// <returns>-1. Not supported</returns>
		public int GetSerialPortPowerState() { return -1; }
		#endregion

		#region IsHardwarePresent  
		/// <summary>
		/// Returns true if the harware exist or false otherwise 
		/// </summary>
		/// <param name="Hardware">Name of the hardware to be queried</param>
		/// <returns>true/false</returns>
		public bool IsHardwarePresent(string Hardware)
		{
			switch (Hardware)
			{
				// Presence comes from this fixed list, not from a query to the device. Matching is
				// exact and case-sensitive, and a null name returns false.
				case "PCMCIA Slot0":	// fall through
				case "PCMCIA Slot1":	// fall through
				case "SD-MMC":			// fall through
				case "VModem":			// fall through
				case "USB":				// fall through
				case "Serial Port":
					return true;
				default:
					return false;
			}
		}
		#endregion

		#region Get/Set Device Power Wrappers


		// Returns something most people can understand. 
		// ie. 1 = On, 0 = Off, -1 = not supported, 
		public int GetDevicePower(string Hardware)
		{
			// Only these three names can be controlled. "PCMCIA Slot0", "SD-MMC" and the other
			// present-only names, as well as null, fall through to the exception below.
			switch (Hardware)
			{
                case "VModem":
                    return GetVModemPowerState();
                case "USB":
                    return GetUsbHostPowerState();
                case "Serial Port":
                    return GetSerialPortPowerState();
			}
			throw new ArgumentException("The specified hardware is not present or cannot be controlled.");
		}

		public bool SetDevicePower(string Hardware, int ps)
		{
			switch (Hardware)
			{
                case "VModem":
                    return SetVModemPowerState(ps);
                case "USB":
                    return SetUsbHostPowerState(ps);
                case "Serial Port":
                    return SetSerialPortPowerState(ps);
			}
			throw new ArgumentException("The specified hardware is not present or cannot be controlled.");
		}

		#endregion

		#region IDisposable
		/// <summary>
		/// Dispose the object explicitly
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
		}

		/// <summary>
		/// Dispose the object 
		/// </summary>
		void Dispose(bool calledExplicitly)
		{
			if (_disposed)
				return;

			// The guard on _disposed lets this decrement run once per instance, whether reached
			// from Dispose or the finalizer; the count is static and shared by all instances.
			deviceSpecificReferenceCount--;

			_disposed = true;
		}

		/// <summary>
		/// Destructor
		/// </summary>
		~PeripheralsDeviceSpecificNetbookPro()
		{
			// If Dispose was already called, the guard makes this a no-op, so the count is not
			// decremented twice.
			Dispose(false);
		}
		#endregion
	}
	#endregion
}
